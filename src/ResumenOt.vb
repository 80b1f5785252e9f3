' Builds a work-order summary screen for every subject that shares the current subject's selection
' process: one aggregated query fills a grid, five filter boxes narrow it, an observations box
' writes notes to the selected orders, and a side panel shows totals. On load, the subject's
' id_proceso_seleccion is read and passed to crear_dgv_resumen_ot. That method stores the result
' in dt_copy and dt_filtrar, which are the same table, and stores an independent snapshot in
' dt_original. Every filter button goes through filtrar_ot, which replaces dt_copy with a narrower
' table and rebinds the grid. Load, refresh and each filter end by rebuilding the panel in cell
' column 3, row 1 of tlp_resumen_ot.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Form whose controls are created at runtime and later found again by Name through
''' ObtenerControles, so the control names used here act as lookup keys between methods.
''' </summary>
Public Class ResumenOt
    ''' <summary>
    ''' These three values are passed to every Funciones, Consultas and Formatos_Excel instance the
    ''' form creates.
    ''' </summary>
    Public _id_cliente As String
    ''' <summary>
    ''' The subject id is concatenated directly into the SQL text in the load handler and in
    ''' crear_vista_listado.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Set at the end of the load handler to the work-order folder, with a trailing backslash.
    ''' </summary>
    Public _ruta As String = ""

    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""

    Public cuenta As Integer = 0

    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Deep copy of the last query result; GetFiltroDatagrid restores dt_copy from it when a filter
    ''' box is emptied.
    ''' </summary>
    Public dt_original As New DataTable
    Public dt_filtrar As New DataTable
    ''' <summary>
    ''' Current filtered table; each filter starts from it, so filters from different boxes
    ''' accumulate until one is cleared or the list is rebuilt.
    ''' </summary>
    Public dt_copy As New DataTable

    ''' <summary>
    ''' Builds the grid before the filter boxes and before the totals panel, because the panel and
    ''' later handlers find the grid by name among the form's controls.
    ''' </summary>
    Private Sub ResumenOt_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim listado_ As String = Nothing
        ' Returns the selection process of the current subject; crear_dgv_resumen_ot uses it to
        ' list the orders of all subjects in that process.
        listado_ = funciones.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")
        Dim gb_resumen_ot As New GroupBox
        gb_resumen_ot = funciones.crear_groupbox_generico("gb_resumen_ot", "Listado de Ot", "")
        Dim dgv_resumen_ot As New DataGridView
        dgv_resumen_ot = crear_dgv_resumen_ot(listado_)
        gb_resumen_ot.Controls.Add(dgv_resumen_ot)

        Dim bt_imprimir As New Button
        Dim bt_listado As New Button
        Dim bt_generar As New Button
        Dim bt_observaciones As New Button
        Dim bt_actualizar As New Button

        ' The first argument to crear_cuadro_herramienta pairs with the target type: 5 is assigned
        ' to Buttons, 2 to a TextBox and 4 to Labels throughout this form.
        bt_imprimir = funciones.crear_cuadro_herramienta(5, "bt_imprimir", "Imprimir", "1", 1)
        bt_imprimir.Dock = DockStyle.Fill
        AddHandler bt_imprimir.MouseClick, AddressOf imprimir_resumen_ot_

        bt_listado = funciones.crear_cuadro_herramienta(5, "bt_listado", "Vista Listado", "2", 1)
        bt_listado.Dock = DockStyle.Fill
        AddHandler bt_listado.MouseClick, AddressOf crear_vista_listado

        bt_actualizar = funciones.crear_cuadro_herramienta(5, "bt_actualizar", "", "0", 1)
        bt_actualizar.Dock = DockStyle.Fill
        Dim miImagen As String = "actualizar1"
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(miImagen)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_actualizar.BackColor = SystemColors.Control
        ' Refresh reuses the list view handler, so clicking it re-runs the query and drops any
        ' active filter.
        AddHandler bt_actualizar.MouseClick, AddressOf crear_vista_listado

        bt_observaciones = funciones.crear_cuadro_herramienta(5, "bt_observaciones", "Observaciones", "0", 1)
        bt_observaciones.Dock = DockStyle.Fill
        ' Both handlers hang on the same click and run in the order attached: the observations are
        ' saved first, then the list is rebuilt so the new text shows in the observaciones column.
        AddHandler bt_observaciones.MouseClick, AddressOf guardar_observaciones
        AddHandler bt_observaciones.MouseClick, AddressOf crear_vista_listado

        Dim tb_observaciones As New TextBox
        tb_observaciones = funciones.crear_cuadro_herramienta(2, "tb_observaciones", "", "1", 1)
        tb_observaciones.Dock = DockStyle.Fill
        tb_observaciones.Multiline = True

        Dim gb_filtro_por_asunto As New GroupBox
        gb_filtro_por_asunto = gb_filtro_asunto()
        Dim gb_filtro_ot As New GroupBox
        gb_filtro_ot = gb_filtro_por_ot()
        Dim gb_filtro_estado As New GroupBox
        gb_filtro_estado = gb_filtro_por_estado()
        Dim gb_filtro_tipo_ot As New GroupBox
        gb_filtro_tipo_ot = gb_filtro_por_tipo_ot()
        Dim gb_filtro_subwin As New GroupBox
        gb_filtro_subwin = gb_filtro_por_subwin()

        tlp_resumen_ot.Controls.Add(bt_imprimir, 0, 0)
        tlp_resumen_ot.Controls.Add(bt_listado, 1, 0)
        tlp_resumen_ot.Controls.Add(bt_generar, 2, 0)
        ' Columns 3 and 4 of row 1 are left free here; they hold the totals panel placed below.
        tlp_resumen_ot.Controls.Add(bt_observaciones, 6, 0)
        tlp_resumen_ot.Controls.Add(tb_observaciones, 7, 0)
        tlp_resumen_ot.SetColumnSpan(tb_observaciones, 3)
        tlp_resumen_ot.Controls.Add(bt_actualizar, 0, 1)
        tlp_resumen_ot.Controls.Add(gb_filtro_por_asunto, 5, 1)
        tlp_resumen_ot.Controls.Add(gb_filtro_ot, 6, 1)
        tlp_resumen_ot.Controls.Add(gb_filtro_estado, 7, 1)
        tlp_resumen_ot.Controls.Add(gb_filtro_tipo_ot, 8, 1)
        tlp_resumen_ot.Controls.Add(gb_filtro_subwin, 9, 1)

        ' The grid group spans all ten columns and eight rows beneath the toolbar row and the
        ' filter row.
        tlp_resumen_ot.Controls.Add(gb_resumen_ot, 0, 2)
        tlp_resumen_ot.SetColumnSpan(gb_resumen_ot, 10)
        tlp_resumen_ot.SetRowSpan(gb_resumen_ot, 8)

        ' Clears whatever occupies cell (3,1) before the totals panel is placed there, so the
        ' panel does not land beside an older control.
        tlp_resumen_ot.Controls.Remove(tlp_resumen_ot.GetControlFromPosition(3, 1))
        Dim tlp_resumen_tnp As New TableLayoutPanel
        tlp_resumen_tnp = crear_tlp_resumen_ot_horas()
        tlp_resumen_ot.Controls.Add(tlp_resumen_tnp, 3, 1)
        tlp_resumen_ot.SetColumnSpan(tlp_resumen_tnp, 2)
        tlp_resumen_ot.SetRowSpan(tlp_resumen_tnp, 1)
        ' Ensures the folder exists and keeps its path with a trailing separator for building file
        ' names.
        _ruta = crear_directorio("C:\Solvirel_dodom\Ot")
    End Sub

    ''' <summary>
    ''' Creates the folder when it is missing and returns the path with a backslash appended, e.g.
    ''' "C:\Solvirel_dodom\Ot" becomes "C:\Solvirel_dodom\Ot\".
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        'Verificar si el directorio ya existe
        If Not IO.Directory.Exists(ruta) Then
            'Crear el directorio
            IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta + "\"
    End Function

    ''' <summary>
    ''' Turns a value into an integer literal for SQL text, or into NULL. Nothing, DBNull and text
    ''' that is not a whole number all give "NULL". For example, " 42 " gives "42", "4.5" gives
    ''' "NULL", and "-7" gives "-7".
    ''' </summary>
    Private Function entero_sql(valor As Object) As String
        Dim numero As Long
        ' Parsing with the invariant culture makes the result independent of the machine's
        ' regional settings; Trim allows surrounding spaces.
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso
            Long.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, numero) Then
            Return numero.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function
    ''' <summary>
    ''' Runs the summary query, keeps its result in the form's table fields and wraps it in a grid
    ''' named dgv_resumen_ot, the name every other handler looks up.
    ''' </summary>
    Function crear_dgv_resumen_ot(listado_ As String) As DataGridView
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New DataTable
        ' Three CTEs aggregate per order. rc holds committed quantity times unit price, MOD and
        ' MOI. rj holds executed quantity times unit price. hr holds total hours plus client hours
        ' split by grabar_cliente = 'S' or not. Only orders with ot_tnp = 'Ot' that are not
        ' deleted are listed. precio_mod_contrato is committed over MOD, e.g. 1000 / 250 = 4.
        ' estado_ot is blank while id_ot_t_estado is 1 or less. If listado_ is not an integer, the
        ' subquery compares against NULL and the grid comes back empty.
        consulta = funciones.Consulta_datatable(
            "WITH rc as ( SELECT 
p.id_asunto,
o.id_ot,
SUM( rc.c_comprometido*p.precio_unitario) as `comprometido_Ot`,
SUM( rc.c_comprometido*p.M_O_D) as mod_contrato,
SUM( rc.c_comprometido*p.M_O_I) as moi_contrato
FROM DodoM_norravex_ce_comprometido as rc 
LEFT JOIN gstpr_prod_preciario as p on rc.id_preciario=p.id_preciario
LEFT JOIN DodoM_ots as o on o.id_ot=rc.id_ot and o.f_eliminar IS NULL
WHERE rc.f_eliminar IS NULL AND o.ot_tnp='Ot'
GROUP BY o.id_ot),
rj as ( SELECT 
p.id_asunto,
o.id_ot,
SUM( rj.c_ejecutado*p.precio_unitario) as `ejecutado_Ot`
FROM DodoM_norravex_ce_ejecutado as rj 
LEFT JOIN gstpr_prod_preciario as p on rj.id_preciario=p.id_preciario
LEFT JOIN DodoM_ots as o on o.id_ot=rj.id_ot and o.f_eliminar IS NULL
WHERE rj.f_eliminar IS NULL AND o.ot_tnp='Ot'
GROUP BY o.id_ot),
hr as ( SELECT 
o.id_ot,
SUM(p.hr) as `Hr`,
SUM(IF(p.grabar_cliente = 'S', p.hcl, 0)) as `Hcl_S`,
SUM(IF(not p.grabar_cliente = 'S', p.hcl, 0)) as `Hcl_N`
FROM DodoM_partes_horas_datos as p
LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot and o.f_eliminar IS NULL
WHERE p.f_eliminar IS NULL AND o.ot_tnp='Ot' 
GROUP BY o.id_ot)
SELECT 
o.id_asunto,
a.asunto,
cc.cod_contrato,
tn.tipo_not as `Parada_Inv`,
o.id_ot,
o.cod_ot,
o.indice,
CONCAT(o.cod_ot, '-', o.indice) as nombre,
cg.tipo_subwin as subwin,
d.descripcion,
d.certificacion,
d.estado_certificacion,
d.acta,
rc.`comprometido_Ot`,
rj.`ejecutado_Ot`,
s.cod_supervisor,
hr.Hr,
hr.Hcl_S,
hr.Hcl_N,
rc.mod_contrato,
rc.moi_contrato,
rc.`comprometido_Ot` / rc.mod_contrato AS precio_mod_contrato,
if(o.id_ot_t_estado>1,te.cod_ot_t_estado,'') as estado_ot,
dt.observaciones
FROM DodoM_ots as o 
LEFT JOIN DodoM_ots_datos as dt on dt.id_ot=o.id_ot AND dt.f_eliminar IS NULL
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=d.id_supervisor
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_asunto=o.id_asunto AND imprimir = 1
LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto 
LEFT JOIN DodoM_ots_tipos_estados as te on te.id_ot_t_estado=o.id_ot_t_estado
LEFT JOIN gstpr_prod_tipo_not as tn on tn.id_tipo_not=d.id_tipo_not
LEFT JOIN rc on rc.id_ot=o.id_ot
LEFT JOIN rj on rj.id_ot=o.id_ot
LEFT JOIN hr on hr.id_ot=o.id_ot
LEFT JOIN DodoM_norravex_carga as cg on cg.id_ot=o.id_ot
WHERE o.ot_tnp='Ot' AND o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = " & entero_sql(listado_) & ")
GROUP BY o.id_ot ORDER BY o.id_asunto, o.cod_ot, o.indice")
        ' dt_copy, dt_filtrar and the grid's table are one object, while dt_original is a separate
        ' copy that filtering never alters.
        dt_copy = consulta
        dt_filtrar = dt_copy
        dt_original = consulta.Copy
        Dim dgv_resumen_ot As New DataGridView
        dgv_resumen_ot = funciones.crear_datagridview(consulta, "dgv_resumen_ot", 4, "0")
        ' Fill stretches the columns to the grid width instead of sizing them to their content.
        dgv_resumen_ot.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        For Each column As DataGridViewColumn In dgv_resumen_ot.Columns
        Next
        Return dgv_resumen_ot
    End Function
    ''' <summary>
    ''' Handler for the list button, refresh and observations: it discards the grid group and
    ''' rebuilds it from the database, which also resets dt_copy and dt_original and so drops any
    ''' filter.
    ''' </summary>
    Private Sub crear_vista_listado(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_resumen_ot As New GroupBox

        ' Exit For right after removing the group box stops the loop from continuing over a
        ' collection that has just changed; disposing the group also disposes the old grid inside
        ' it.
        For Each group As Control In funciones.ObtenerControles(Of GroupBox)(Me)
            If group.Name = "gb_resumen_ot" Then
                gb_resumen_ot = group
                tlp_resumen_ot.Controls.Remove(gb_resumen_ot)
                gb_resumen_ot.Dispose()
                Exit For
            End If
        Next
        Dim listado_ As String = Nothing
        ' The selection process is read again so the rebuilt list follows any change made since
        ' load.
        listado_ = funciones.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")
        gb_resumen_ot = funciones.crear_groupbox_generico("gb_resumen_ot", "Listado de Ot", "")

        Dim dgv_resumen_ot As New DataGridView
        dgv_resumen_ot = crear_dgv_resumen_ot(listado_)
        gb_resumen_ot.Controls.Add(dgv_resumen_ot)

        tlp_resumen_ot.Controls.Add(gb_resumen_ot, 0, 2)
        tlp_resumen_ot.SetColumnSpan(gb_resumen_ot, 10)
        tlp_resumen_ot.SetRowSpan(gb_resumen_ot, 8)

        Dim bt_generar As New Button
        ' Re-enables buttons with these names wherever they sit on the form; names that are not
        ' present are simply not matched.
        For Each control As Control In funciones.ObtenerControles(Of Button)(Me)
            If control.Name = "bt_entregado" Or control.Name = "bt_firmado" Or control.Name = "bt_observaciones" Then
                DirectCast(control, Button).Enabled = True
            End If
        Next
        ' The old panel is removed and disposed before a new one is built, so each refresh
        ' recomputes the totals; the null-conditional call covers an empty cell.
        Dim tlp_anterior As Control = tlp_resumen_ot.GetControlFromPosition(3, 1)
        tlp_resumen_ot.Controls.Remove(tlp_anterior)
        tlp_anterior?.Dispose()
        Dim tlp_resumen_tnp As New TableLayoutPanel
        tlp_resumen_tnp = crear_tlp_resumen_ot_horas()
        tlp_resumen_ot.Controls.Add(tlp_resumen_tnp, 3, 1)
        tlp_resumen_ot.SetColumnSpan(tlp_resumen_tnp, 2)
        tlp_resumen_ot.SetRowSpan(tlp_resumen_tnp, 1)
    End Sub

    ''' <summary>
    ''' Writes the text of tb_observaciones to every order selected in the grid. It updates the live
    ''' DodoM_ots_datos row of an order when one exists and inserts a new row otherwise. It stops
    ''' with a message when the text is empty or no row is selected.
    ''' </summary>
    Private Sub guardar_observaciones(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tnp As New Button
        tnp = sender

        Dim dgv As New DataGridView
        For Each control As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_ot" Then
                dgv = control
                Exit For
            End If
        Next
        Dim observaciones As String = ""
        For Each control As Control In funciones.ObtenerControles(Of TextBox)(Me)
            Dim tb As New TextBox
            If control.Name = "tb_observaciones" Then
                observaciones = DirectCast(control, TextBox).Text
                Exit For
            End If
        Next
        If observaciones.Length = 0 Then
            MsgBox("No ha introducido observaciones. Proceso cancelado")
            Exit Sub
        End If

        Dim seleccionadas As New List(Of String)
        ' Uses SelectedRows, so only whole selected rows count; selected cells alone leave the
        ' list empty.
        For Each row In dgv.SelectedRows
            seleccionadas.Add(row.cells("id_ot").Value)
        Next
        If seleccionadas.Count = 0 Then
            MsgBox("No ha seleccionado ninguna ot para modificar. Proceso cancelado")
            Exit Sub
        End If
        Dim cadena_seleccionadas As String = ""
        For Each sele In seleccionadas
            ' Each id is prepended with a trailing comma, so ids 5 and 9 give "5," then "9,5,";
            ' the Substring below removes the last comma, giving "9,5".
            cadena_seleccionadas = entero_sql(sele) & "," & cadena_seleccionadas
        Next
        cadena_seleccionadas = cadena_seleccionadas.Substring(0, cadena_seleccionadas.Length - 1)
        Dim consulta As New DataTable
        ' The LEFT JOIN keeps orders that have no live data row, with id_ot_datos as DBNull, which
        ' is what marks them for insertion below.
        consulta = funciones.Consulta_datatable("SELECT d.id_ot_datos, o.id_ot FROM DodoM_ots as o
LEFT JOIN DodoM_ots_datos as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL WHERE o.id_ot IN (" & cadena_seleccionadas & ")")
        Dim actualizar As New List(Of Hashtable)
        Dim insertar As New List(Of Hashtable)
        ' Each selected id is matched against every query row, and a separate lookup of the live
        ' id_ot_datos is run for each row.
        For Each ot In seleccionadas
            For Each consult As DataRow In consulta.Rows
                Dim id_tnp As Integer = consult("id_ot")
                Dim id_ot_datos As String = funciones.Consulta_string("SELECT id_ot_datos FROM DodoM_ots_datos WHERE f_eliminar IS NULL and id_ot = " & id_tnp, "id_ot_datos")
                If consult("id_ot") = ot Then
                    ' A non-empty lookup means a live data row exists, so the order is queued for
                    ' update with the current user and time in e_crear and f_crear.
                    If id_ot_datos.Length > 0 Then
                        Dim update As New Hashtable From {
                                    {"id_ot_datos", id_ot_datos},
                                    {"observaciones", observaciones},
                                    {"e_crear", _auth_id},
                                    {"f_crear", Now}
                                }
                        actualizar.Add(update)
                    End If
                    ' A DBNull id from the join means the order has no live data row yet, so a new
                    ' row is queued for insertion.
                    If IsDBNull(consult("id_ot_datos")) Then
                        Dim insert As New Hashtable
                        insert.Add("id_ot", consult("id_ot"))
                        insert.Add("observaciones", observaciones)
                        insert.Add("e_crear", _auth_id)
                        insert.Add("f_crear", Now)
                        insertar.Add(insert)
                    End If
                End If
            Next
        Next
        ' The batch calls run only when their lists hold entries, so an empty list never reaches
        ' the database helpers.
        If actualizar.Count <> 0 Then
            funciones.update_insert_select_multiple_tabla(actualizar, "DodoM_ots_datos", "id_ot_datos")
        End If
        If insertar.Count <> 0 Then
            funciones.insert_multiple_tabla(insertar, "DodoM_ots_datos")
        End If
        MsgBox("Se ha introducido las observaciones de las ot indicadas")
    End Sub

    ''' <summary>
    ''' Filter by subject. The TextBox name must equal a grid column name, here asunto, because
    ''' GetFiltroDatagrid matches columns by that name.
    ''' </summary>
    Function gb_filtro_asunto() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_filtro_ot As New GroupBox
        ' filtrar_ot finds its target grid by comparing grid names with this group box's Tag, so
        ' "dgv_resumen_ot" must match the grid's name.
        gb_filtro_ot = funciones.crear_groupbox_generico("gb_filtro_ot", "Filtrar ot por asunto", "dgv_resumen_ot")

        Dim tlp_filtro As New TableLayoutPanel
        tlp_filtro = funciones.crear_tlp(1, 2, "Tlp_filtro_ot", 1)


        Dim tb_filtro_ot As New TextBox
        tb_filtro_ot = funciones.crear_cuadro_herramienta(2, "asunto", "", 1, 1)

        Dim bt_filtro_ot As New Button
        ' The "System.String" passed here is read back by filtrar_ot as the button's Tag. It goes
        ' to GetFiltroDatagrid as the type name a column must have to be searched.
        bt_filtro_ot = funciones.crear_cuadro_herramienta(5, "bt_filtro_ot", "Filtrar", "System.String", 1)
        AddHandler bt_filtro_ot.Click, AddressOf filtrar_ot

        tlp_filtro.Controls.Add(tb_filtro_ot, 0, 0)
        tlp_filtro.Controls.Add(bt_filtro_ot, 0, 1)

        gb_filtro_ot.Controls.Add(tlp_filtro)
        Return gb_filtro_ot
    End Function


    ''' <summary>
    ''' Same layout as the subject filter, but the TextBox is named cod_ot, so it searches the order
    ''' code column.
    ''' </summary>
    Function gb_filtro_por_ot() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_filtro_ot As New GroupBox
        gb_filtro_ot = funciones.crear_groupbox_generico("gb_filtro_por_ot", "Filtrar ot por ot", "dgv_resumen_ot")

        Dim tlp_filtro As New TableLayoutPanel
        tlp_filtro = funciones.crear_tlp(1, 2, "Tlp_filtro_po_ot", 1)


        Dim tb_filtro_ot As New TextBox
        tb_filtro_ot = funciones.crear_cuadro_herramienta(2, "cod_ot", "", 1, 1)

        Dim bt_filtro_ot As New Button
        bt_filtro_ot = funciones.crear_cuadro_herramienta(5, "bt_filtro_por_ot", "Filtrar", "System.String", 1)
        AddHandler bt_filtro_ot.Click, AddressOf filtrar_ot

        tlp_filtro.Controls.Add(tb_filtro_ot, 0, 0)
        tlp_filtro.Controls.Add(bt_filtro_ot, 0, 1)

        gb_filtro_ot.Controls.Add(tlp_filtro)
        Return gb_filtro_ot
    End Function
    ''' <summary>
    ''' Same layout, searching the estado_ot column computed in the summary query.
    ''' </summary>
    Function gb_filtro_por_estado() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_filtro_ot As New GroupBox
        gb_filtro_ot = funciones.crear_groupbox_generico("gb_filtro_ot_estado", "Filtrar ot por estado", "dgv_resumen_ot")

        Dim tlp_filtro As New TableLayoutPanel
        tlp_filtro = funciones.crear_tlp(1, 2, "Tlp_filtro_ot_estado", 1)


        Dim tb_filtro_ot As New TextBox
        tb_filtro_ot = funciones.crear_cuadro_herramienta(2, "estado_ot", "", 1, 1)

        Dim bt_filtro_ot As New Button
        bt_filtro_ot = funciones.crear_cuadro_herramienta(5, "bt_filtro_ot_estado", "Filtrar", "System.String", 1)
        AddHandler bt_filtro_ot.Click, AddressOf filtrar_ot

        tlp_filtro.Controls.Add(tb_filtro_ot, 0, 0)
        tlp_filtro.Controls.Add(bt_filtro_ot, 0, 1)

        gb_filtro_ot.Controls.Add(tlp_filtro)
        Return gb_filtro_ot
    End Function
    ''' <summary>
    ''' Same layout, searching Parada_Inv, the alias given to tipo_not in the summary query.
    ''' </summary>
    Function gb_filtro_por_tipo_ot() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_filtro_ot As New GroupBox
        gb_filtro_ot = funciones.crear_groupbox_generico("gb_filtro_tipo_ot", "Filtrar ot por tipo Ot (Parada-Inversión)", "dgv_resumen_ot")

        Dim tlp_filtro As New TableLayoutPanel
        tlp_filtro = funciones.crear_tlp(1, 2, "Tlp_filtro_tipo_ot", 1)


        Dim tb_filtro_ot As New TextBox
        tb_filtro_ot = funciones.crear_cuadro_herramienta(2, "Parada_Inv", "", 1, 1)

        Dim bt_filtro_ot As New Button
        bt_filtro_ot = funciones.crear_cuadro_herramienta(5, "bt_filtro_tipo_ot", "Filtrar", "System.String", 1)
        AddHandler bt_filtro_ot.Click, AddressOf filtrar_ot

        tlp_filtro.Controls.Add(tb_filtro_ot, 0, 0)
        tlp_filtro.Controls.Add(bt_filtro_ot, 0, 1)

        gb_filtro_ot.Controls.Add(tlp_filtro)
        Return gb_filtro_ot
    End Function
    ''' <summary>
    ''' Same layout, searching subwin, the alias of tipo_subwin in the summary query.
    ''' </summary>
    Function gb_filtro_por_subwin() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_filtro_ot As New GroupBox
        gb_filtro_ot = funciones.crear_groupbox_generico("gb_filtro_subwin", "Filtrar ot por Subwin", "dgv_resumen_ot")

        Dim tlp_filtro As New TableLayoutPanel
        tlp_filtro = funciones.crear_tlp(1, 2, "Tlp_filtro_subwin", 1)


        Dim tb_filtro_ot As New TextBox
        tb_filtro_ot = funciones.crear_cuadro_herramienta(2, "subwin", "", 1, 1)

        Dim bt_filtro_ot As New Button
        bt_filtro_ot = funciones.crear_cuadro_herramienta(5, "bt_filtro_subwin", "Filtrar", "System.String", 1)
        AddHandler bt_filtro_ot.Click, AddressOf filtrar_ot

        tlp_filtro.Controls.Add(tb_filtro_ot, 0, 0)
        tlp_filtro.Controls.Add(bt_filtro_ot, 0, 1)

        gb_filtro_ot.Controls.Add(tlp_filtro)
        Return gb_filtro_ot
    End Function

    ''' <summary>
    ''' Shared handler of all filter buttons. It finds the button's parent group box and the text
    ''' box inside it, then the grid named by the group box's Tag. It binds the filtered table
    ''' through a new BindingSource and sorts by cod_ot. Errors are shown as a message.
    ''' </summary>
    Private Sub filtrar_ot(sender As Button, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_ As New Button
        bt_ = sender

        Try
            Dim tlp_padre As New GroupBox
            tlp_padre = funciones.gb_padre(bt_)

            Dim tb_buscador As New TextBox
            ' The loop keeps the last TextBox found; each filter group holds exactly one.
            For Each control As Control In funciones.ObtenerControles(Of TextBox)(tlp_padre)
                tb_buscador = control
            Next

            Dim dgv_configuracion_indicadores As New DataGridView
            For Each control As Control In funciones.ObtenerControles(Of DataGridView)(Me)
                If control.Name = tlp_padre.Tag Then
                    dgv_configuracion_indicadores = control
                    Exit For
                End If
            Next

            Dim dt As New DataTable
            dt = GetFiltroDatagrid(tb_buscador, bt_.Tag)
            Dim suppliersBindingSource = New BindingSource() With {
                    .DataSource = dt
                }

            dgv_configuracion_indicadores.DataSource = suppliersBindingSource

            dgv_configuracion_indicadores.Sort(dgv_configuracion_indicadores.Columns.Item("cod_ot"), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            MsgBox("No se puede realizar la búsqueda por: " & ex.Message)
        End Try

        ' The totals panel is rebuilt after the Try block, so this runs even when the search
        ' failed.
        Dim tlp_anterior As Control = tlp_resumen_ot.GetControlFromPosition(3, 1)
        tlp_resumen_ot.Controls.Remove(tlp_anterior)
        tlp_anterior?.Dispose()
        Dim tlp_resumen_tnp As New TableLayoutPanel
        tlp_resumen_tnp = crear_tlp_resumen_ot_horas()
        tlp_resumen_ot.Controls.Add(tlp_resumen_tnp, 3, 1)
        tlp_resumen_ot.SetColumnSpan(tlp_resumen_tnp, 2)
        tlp_resumen_ot.SetRowSpan(tlp_resumen_tnp, 1)
    End Sub

    ''' <summary>
    ''' Splits the box text on spaces and builds a DataTable filter where each word becomes "column
    ''' like '%word%'" on the column whose name equals tb.Name and whose type matches gtype. Words
    ''' are joined with AND. For example, "A 12" in the cod_ot box gives "(cod_ot like '%A%')and
    ''' (cod_ot like '%12%')".
    ''' </summary>
    Public Function GetFiltroDatagrid(ByVal tb As TextBox, ByVal gtype As String) As DataTable
        Dim objDT As New DataTable
        objDT = dt_copy.Copy
        Dim estado As String = tb.Text.ToString
        Dim words As Integer = estado.Split(Chr(32)).Count()
        Dim filtro As String = ""
        Dim cadena As String = ""
        Dim columna As String = ""
        For i_palabra = 0 To words - 1
            Dim varStr As String = tb.Text.ToString.Split(Chr(32)).GetValue(i_palabra)
            ' Doubling single quotes keeps a quote in the typed text from ending the string
            ' literal inside the filter expression.
            varStr = varStr.Replace("'", "''")
            If i_palabra = 0 Then
                Dim con As Integer = 0
                For Each row As DataColumn In objDT.Columns
                    columna = row.ColumnName
                    If tb.Name = columna And row.DataType = Type.GetType(gtype) Then
                        If con = 0 Then
                            cadena = "" & columna & " like '%" & varStr & "%'"
                        Else
                            cadena = cadena & " or " & columna & " like '%" & varStr & "%'"
                        End If
                        con += 1
                    End If
                Next
                filtro = "(" & cadena & ")"
            Else
                Dim con As Integer = 0
                For Each row As DataColumn In objDT.Columns
                    columna = row.ColumnName
                    If tb.Name = columna And row.DataType = Type.GetType(gtype) Then
                        If con = 0 Then
                            cadena = "" & columna & " like '%" & varStr & "%'"
                        Else
                            cadena = cadena & " or " & columna & " like '%" & varStr & "%'"
                        End If
                        con += 1
                    End If
                Next

                filtro = filtro & "and (" & cadena & ")"
            End If
        Next
        ' Clone copies only the schema; the matching rows are then imported into it.
        Dim objDT2 As DataTable = dt_copy.Clone
        ' The search runs on dt_copy, the current filtered table, so a second filter narrows the
        ' first one's result rather than the full list.
        Dim rows() As DataRow = dt_copy.Select(filtro, columna)
        For Each row As DataRow In rows
            objDT2.ImportRow(row)
        Next

        ' Empty text resets dt_copy to the full query result. A word left empty by two consecutive
        ' spaces becomes like '%%', which matches any non-null value.
        If tb.Text = "" Then
            dt_copy = dt_original.Copy
        Else
            dt_copy = objDT2.Copy
        End If
        Return dt_copy
    End Function

    ''' <summary>
    ''' Builds the totals panel. Row 0 is left empty; rows 1 to 5 show a label across columns 0 and
    ''' 1, an amount in column 2 and a count in column 3. All figures are summed from the rows of a
    ''' grid found by name on the form.
    ''' </summary>
    Function crear_tlp_resumen_ot_horas() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        tlp = funciones.crear_tlp(4, 6, "tlp_resumen_tnp", 1)
        Dim lb_total_importe As New Label
        Dim lb_firmados As New Label
        Dim lb_pte_firma As New Label
        Dim lb_anulados As New Label
        Dim lb_abierto As New Label
        lb_total_importe = funciones.crear_cuadro_herramienta(4, "lb_total_importe", "Total Importe", 1, 1)
        lb_firmados = funciones.crear_cuadro_herramienta(4, "lb_firmados", "Total Firmados", 2, 1)
        lb_pte_firma = funciones.crear_cuadro_herramienta(4, "lb_pte_firma", "Total Pte. Firma", 3, 1)
        lb_anulados = funciones.crear_cuadro_herramienta(4, "lb_anulados", "Total Anulados", 4, 1)
        lb_abierto = funciones.crear_cuadro_herramienta(4, "lb_abierto", "Total Abiertos", 11, 1)

        Dim tb_total_importe As New Label
        Dim tb_firmados As New Label
        Dim tb_pte_firma As New Label
        Dim tb_anulados As New Label
        Dim tb_abierto As New Label
        tb_total_importe = funciones.crear_cuadro_herramienta(4, "tb_total_importe", "", 5, 0)
        tb_firmados = funciones.crear_cuadro_herramienta(4, "tb_firmados", "", 6, 0)
        tb_pte_firma = funciones.crear_cuadro_herramienta(4, "tb_pte_firma", "", 7, 0)
        tb_anulados = funciones.crear_cuadro_herramienta(4, "tb_anulados", "", 8, 0)
        tb_abierto = funciones.crear_cuadro_herramienta(4, "tb_abierto", "", 10, 0)

        Dim tb_total_cuenta As New Label
        Dim tb_firmados_cuenta As New Label
        Dim tb_pte_firma_cuenta As New Label
        Dim tb_anulados_cuenta As New Label
        Dim tb_abierto_cuenta As New Label
        tb_total_cuenta = funciones.crear_cuadro_herramienta(4, "tb_total_cuenta", "", 5, 0)
        tb_firmados_cuenta = funciones.crear_cuadro_herramienta(4, "tb_firmados_cuenta", "", 6, 0)
        tb_pte_firma_cuenta = funciones.crear_cuadro_herramienta(4, "tb_pte_firma_cuenta", "", 7, 0)
        tb_anulados_cuenta = funciones.crear_cuadro_herramienta(4, "tb_anulados_cuenta", "", 8, 0)
        tb_abierto_cuenta = funciones.crear_cuadro_herramienta(4, "tb_abierto_cuenta", "", 9, 0)

        Dim total_importe As Double = 0
        Dim total_firmado As Double = 0
        Dim total_pte_firma As Double = 0
        Dim total_anulados As Double = 0
        Dim total_abierto As Double = 0
        Dim cuenta_total As Double = 0
        Dim cuenta_firmados As Double = 0
        Dim cuenta_pte_firma As Double = 0
        Dim cuenta_anulados As Double = 0
        Dim cuenta_abierto As Double = 0
        Dim dgv_resumen_ot As New DataGridView
        ' If no grid with this name is found, the freshly created grid has no rows and every
        ' figure stays at zero.
        For Each control As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_ot = control
                Exit For
            End If
        Next
        For w = 0 To dgv_resumen_ot.RowCount - 1
            ' IIf evaluates both branches, and a DBNull amount is taken as 0.
            Dim importe As Double = IIf(IsDBNull(dgv_resumen_ot.Item("importe tnp", w).Value), 0, dgv_resumen_ot.Item("importe tnp", w).Value)
            Dim estado_tnp As Object = dgv_resumen_ot.Item("estado_tnp", w).Value
            ' Only "Abierto", "TNP pendiente de firma" and "TNP firmado" add to the overall count
            ' and amount. "TNP Anulado" adds only to the Anulados figures; any other value,
            ' including DBNull, adds nothing.
            Select Case estado_tnp
                ' Example: rows Abierto 100, TNP firmado 50 and TNP Anulado 30 give a total of 150
                ' over 2 orders, and 30 over 1 order as cancelled.
                Case "Abierto"
                    cuenta_total = cuenta_total + 1
                    total_importe = total_importe + importe
                    cuenta_abierto = cuenta_abierto + 1
                    total_abierto = total_abierto + importe
                Case "TNP pendiente de firma"
                    cuenta_total = cuenta_total + 1
                    total_importe = total_importe + importe
                    cuenta_pte_firma = cuenta_pte_firma + 1
                    total_pte_firma = total_pte_firma + importe
                Case "TNP firmado"
                    cuenta_total = cuenta_total + 1
                    total_importe = total_importe + importe
                    cuenta_firmados = cuenta_firmados + 1
                    total_firmado = total_firmado + importe
                Case "TNP Anulado"
                    cuenta_anulados = cuenta_anulados + 1
                    total_anulados = total_anulados + importe

            End Select
        Next
        ' Format uses the current culture, so the separators shown depend on the machine's
        ' regional settings.
        tb_total_importe.Text = Format(CDec(total_importe), "##,##0.00")
        tb_firmados.Text = Format(CDec(total_firmado), "##,##0.00")
        tb_pte_firma.Text = Format(CDec(total_pte_firma), "##,##0.00")
        tb_anulados.Text = Format(CDec(total_anulados), "##,##0.00")
        tb_abierto.Text = Format(CDec(total_abierto), "##,##0.00")

        ' Counts use the same two-decimal pattern as amounts, so a count of 2 shows with two
        ' decimals.
        tb_total_cuenta.Text = Format(CDec(cuenta_total), "##,##0.00")
        tb_firmados_cuenta.Text = Format(CDec(cuenta_firmados), "##,##0.00")
        tb_pte_firma_cuenta.Text = Format(CDec(cuenta_pte_firma), "##,##0.00")
        tb_anulados_cuenta.Text = Format(CDec(cuenta_anulados), "##,##0.00")
        tb_abierto_cuenta.Text = Format(CDec(cuenta_abierto), "##,##0.00")

        tlp.Controls.Add(lb_total_importe, 0, 1)
        tlp.SetColumnSpan(lb_total_importe, 2)
        tlp.Controls.Add(lb_firmados, 0, 2)
        tlp.SetColumnSpan(lb_firmados, 2)
        tlp.Controls.Add(lb_pte_firma, 0, 3)
        tlp.SetColumnSpan(lb_pte_firma, 2)
        tlp.Controls.Add(lb_anulados, 0, 4)
        tlp.SetColumnSpan(lb_anulados, 2)
        tlp.Controls.Add(lb_abierto, 0, 5)
        tlp.SetColumnSpan(lb_abierto, 2)
        tlp.Controls.Add(tb_total_importe, 2, 1)
        tlp.Controls.Add(tb_firmados, 2, 2)
        tlp.Controls.Add(tb_pte_firma, 2, 3)
        tlp.Controls.Add(tb_anulados, 2, 4)
        tlp.Controls.Add(tb_abierto, 2, 5)

        tlp.Controls.Add(tb_total_cuenta, 3, 1)
        tlp.Controls.Add(tb_firmados_cuenta, 3, 2)
        tlp.Controls.Add(tb_pte_firma_cuenta, 3, 3)
        tlp.Controls.Add(tb_anulados_cuenta, 3, 4)
        tlp.Controls.Add(tb_abierto_cuenta, 3, 5)

        Return tlp
    End Function
    ''' <summary>
    ''' Ensures the export folder exists, finds the grid by name and copies its current table into a
    ''' new DataSet.
    ''' </summary>
    Private Sub imprimir_resumen_ot_(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim formatos As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

        Dim carpeta As String = "C:\Solvirel_dodom\Ot\Listado_Ot"
        If Not IO.Directory.Exists(carpeta) Then
            IO.Directory.CreateDirectory(carpeta)
        End If
        Dim dgv_resumen_ot As New DataGridView
        For Each control As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_ot" Then
                dgv_resumen_ot = control
                Exit For
            End If
        Next
        Dim source As New BindingSource
        source = dgv_resumen_ot.DataSource
        Dim objDT As New DataTable
        Dim objDT2 As New DataTable
        ' The cast expects the grid's DataSource to be a BindingSource wrapping a DataTable, which
        ' is how filtrar_ot binds it. Copy keeps the DataSet detached from the table the grid is
        ' showing.
        objDT = CType(source.DataSource, DataTable).Copy
        Dim ds As New DataSet
        ds.Tables.Add(objDT)
    End Sub

End Class
