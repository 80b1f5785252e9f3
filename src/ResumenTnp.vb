' Shows the TNP records of the current contract's selection process in a grid, lets the user
' narrow them with text filters, move selected TNPs to another state or attach observations to
' their work orders, and export the listing. Load builds everything at runtime inside
' tlp_resumen_tnp: a toolbar row, five filter boxes, the grid inside gb_resumen_tnp and a totals
' panel at cell (3,1) computed from the grid's rows. The handlers keep no references to the
' controls that were built; they look up the grid, the observations box and the group by Name
' through fx.ObtenerControles, so those names bind the methods together. Each state button first
' writes to the database and then runs crear_vista_listado, which reloads the grid and the totals.
' Filtering narrows the shared dt_copy table step by step until the grid is reloaded or a filter
' box is left empty.
Imports System.ComponentModel

Public Class ResumenTnp
    ''' <summary>
    ''' These, with _asunto, are passed to every Funciones, Consultas and Formatos_Excel built in
    ''' this class; _auth_id is also written as the e_crear user of each saved record, and as
    ''' e_eliminar when a work order is annulled.
    ''' </summary>
    Public _id_cliente, _auth_id As String
    ''' <summary>
    ''' Must be set before the form loads, because Load uses it to look up the contract's
    ''' id_proceso_seleccion, which decides which TNPs are listed.
    ''' </summary>
    Public _asunto As Integer
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Set on load to the export folder with a trailing backslash, e.g. "C:\Solvirel_dodom\Tnp\".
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
    ''' dt_original keeps the table from the last database load and is what an empty filter box
    ''' restores; dt_copy is the working table that each filter reads and then replaces with its
    ''' result, so successive filters on different columns narrow each other.
    ''' </summary>
    Public dt_original As New DataTable
    Public dt_filtrar As New DataTable
    Public dt_copy As New DataTable
    Public Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Builds the layout. Row 0 holds the action buttons in columns 0-6 and the observations box
    ''' across columns 7-9. Row 1 holds the refresh button at column 0, the totals panel across
    ''' columns 3-4 and the filter boxes in columns 5-9. From row 2 the grid group spans 10 columns
    ''' and 8 rows.
    ''' </summary>
    Private Sub ResumenTnp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)

        'obtengo el x_listado
        Dim id_proceso_seleccion As String = Nothing
        ' The listing covers every asunto whose contract shares this id_proceso_seleccion, not
        ' only _asunto; the value goes as text into the SQL built by crear_dgv_resumen_tnp.
        id_proceso_seleccion = fx.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")

        '********************AQUI COMIENZO LA FUNCION PARA EL LOAD DIRECTAMENTE *****************************
        'PRIMER GROUPBOX SUPERIOR + DATAGRIDVIEW
        Dim gb_resumen_tnp As New GroupBox
        ' The group is named gb_resumen_tnp so that crear_vista_listado and crear_vista_resumen
        ' can find, remove and dispose it when switching views.
        gb_resumen_tnp = fx.crear_groupbox_generico("gb_resumen_tnp", "Listado de Tnp", "")
        Dim dgv_resumen_tnp As New DataGridView
        dgv_resumen_tnp = crear_dgv_resumen_tnp(id_proceso_seleccion)
        gb_resumen_tnp.Controls.Add(dgv_resumen_tnp)

        'segunda ROW BOTONES
        Dim bt_imprimir, bt_listado, bt_resumen, bt_entregado, bt_firmado, bt_anular, bt_actualizar, bt_observaciones As New Button
        ' Going by the variables the results are stored in, kind 5 of crear_cuadro_herramienta
        ' yields a button, kind 2 a text box and kind 4 a label.
        bt_imprimir = fx.crear_cuadro_herramienta(5, "bt_imprimir", "Imprimir", "1", 1)
        bt_imprimir.Dock = DockStyle.Fill
        AddHandler bt_imprimir.MouseClick, AddressOf imprimir_resumen_tnp_
        bt_listado = fx.crear_cuadro_herramienta(5, "bt_listado", "Vista Listado", "2", 1)
        bt_listado.Dock = DockStyle.Fill
        AddHandler bt_listado.MouseClick, AddressOf crear_vista_listado
        bt_resumen = fx.crear_cuadro_herramienta(5, "bt_resumen", "Vista Resumen", "3", 1)
        bt_resumen.Dock = DockStyle.Fill
        AddHandler bt_resumen.MouseClick, AddressOf crear_vista_resumen
        bt_entregado = fx.crear_cuadro_herramienta(5, "bt_entregado", "Pte. Firma", "4", 1)
        bt_entregado.Dock = DockStyle.Fill
        ' WinForms raises handlers in the order they were attached, so the new state is written
        ' before crear_vista_listado reloads the grid and recounts the totals; bt_firmado,
        ' bt_anular and bt_observaciones use the same pairing.
        AddHandler bt_entregado.MouseClick, AddressOf guardar_entregado
        AddHandler bt_entregado.MouseClick, AddressOf crear_vista_listado
        bt_firmado = fx.crear_cuadro_herramienta(5, "bt_firmado", "Firmado", "5", 1)
        bt_firmado.Dock = DockStyle.Fill
        AddHandler bt_firmado.MouseClick, AddressOf guardar_firmado
        AddHandler bt_firmado.MouseClick, AddressOf crear_vista_listado
        bt_anular = fx.crear_cuadro_herramienta(5, "bt_anular", "Anular", "5", 1)
        bt_anular.Dock = DockStyle.Fill
        AddHandler bt_anular.MouseClick, AddressOf guardar_anulado
        AddHandler bt_anular.MouseClick, AddressOf crear_vista_listado

        ' The refresh button has no text and only reloads the listing from the database, which
        ' also drops any active filter.
        bt_actualizar = fx.crear_cuadro_herramienta(5, "bt_actualizar", "", "0", 1)
        bt_actualizar.Dock = DockStyle.Fill
        Dim t_btact As String = "actualizar1"
        ' ResourceManager.GetObject returns Nothing when no resource has this name, which leaves
        ' the button without an image.
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(t_btact)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_actualizar.BackColor = SystemColors.Control
        AddHandler bt_actualizar.MouseClick, AddressOf crear_vista_listado
        bt_observaciones = fx.crear_cuadro_herramienta(5, "bt_observaciones", "Observaciones", "0", 1)
        bt_observaciones.Dock = DockStyle.Fill
        AddHandler bt_observaciones.MouseClick, AddressOf guardar_observaciones
        AddHandler bt_observaciones.MouseClick, AddressOf crear_vista_listado

        'cuadro grande para observaciones
        Dim tb_observaciones As New TextBox
        ' guardar_observaciones reads this box by its name, tb_observaciones; nothing in this
        ' class clears it after saving.
        tb_observaciones = fx.crear_cuadro_herramienta(2, "tb_observaciones", "", "1", 1)
        tb_observaciones.Dock = DockStyle.Fill
        tb_observaciones.Multiline = True

        '****************boxes 2 row *****************
        Dim gb_filtro_tnp, gb_filtro_tnp_ot, gb_filtro_tnp_estado, gb_filtro_tipo_ot, gb_filtro_subwin As New GroupBox
        ' Each filter box holds one text box named after a grid column and a Filtrar button wired
        ' to filtrar_tnp, which reaches the grid through the group's Tag.
        gb_filtro_tnp = gb_filtro_asunto()
        gb_filtro_tnp_ot = gb_filtro_por_ot()
        gb_filtro_tnp_estado = gb_filtro_por_estado()
        gb_filtro_tipo_ot = gb_filtro_por_tipo_ot()
        gb_filtro_subwin = gb_filtro_por_subwin()

        tlp_resumen_tnp.Controls.Add(bt_imprimir, 0, 0)
        tlp_resumen_tnp.Controls.Add(bt_listado, 1, 0)
        tlp_resumen_tnp.Controls.Add(bt_resumen, 2, 0)
        tlp_resumen_tnp.Controls.Add(bt_entregado, 3, 0)
        tlp_resumen_tnp.Controls.Add(bt_firmado, 4, 0)
        tlp_resumen_tnp.Controls.Add(bt_anular, 5, 0)
        tlp_resumen_tnp.Controls.Add(bt_observaciones, 6, 0)
        tlp_resumen_tnp.Controls.Add(tb_observaciones, 7, 0)
        tlp_resumen_tnp.SetColumnSpan(tb_observaciones, 3)
        tlp_resumen_tnp.Controls.Add(bt_actualizar, 0, 1)
        tlp_resumen_tnp.Controls.Add(gb_filtro_tnp, 5, 1)
        tlp_resumen_tnp.Controls.Add(gb_filtro_tnp_ot, 6, 1)
        tlp_resumen_tnp.Controls.Add(gb_filtro_tnp_estado, 7, 1)
        tlp_resumen_tnp.Controls.Add(gb_filtro_tipo_ot, 8, 1)
        tlp_resumen_tnp.Controls.Add(gb_filtro_subwin, 9, 1)

        ' The grid is placed before crear_tlp_resumen_ot_horas runs below, because that method
        ' reads its totals from the dgv_resumen_tnp found in the form; with no grid found, every
        ' count would be zero.
        tlp_resumen_tnp.Controls.Add(gb_resumen_tnp, 0, 2)
        tlp_resumen_tnp.SetColumnSpan(gb_resumen_tnp, 10)
        tlp_resumen_tnp.SetRowSpan(gb_resumen_tnp, 8)

        ' Cell (3,1) is the slot of the totals panel; crear_vista_listado and filtrar_tnp empty it
        ' the same way before adding a freshly computed panel.
        tlp_resumen_tnp.Controls.Remove(tlp_resumen_tnp.GetControlFromPosition(3, 1))
        Dim tlp_resumen_ot_horas As New TableLayoutPanel
        tlp_resumen_ot_horas = crear_tlp_resumen_ot_horas()
        tlp_resumen_tnp.Controls.Add(tlp_resumen_ot_horas, 3, 1)
        tlp_resumen_tnp.SetColumnSpan(tlp_resumen_ot_horas, 2)
        tlp_resumen_tnp.SetRowSpan(tlp_resumen_ot_horas, 1)


        '************directorio donde creo archivos*********************
        _ruta = crear_directorio("C:\Solvirel_dodom\Tnp")


    End Sub
    ''' <summary>
    ''' Creates the folder if it does not exist yet (CreateDirectory also creates missing parent
    ''' folders) and returns it with a backslash appended, so "C:\a\b" yields "C:\a\b\".
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        If Not (IO.Directory.Exists(ruta)) Then
            IO.Directory.CreateDirectory(ruta)

        End If
        Return ruta & "\"

    End Function
    ''' <summary>
    ''' Loads the TNP listing for one selection process into a new grid and makes that table the
    ''' base for filtering. The grid is named dgv_resumen_tnp, the name every handler searches for.
    ''' </summary>
    Public Function crear_dgv_resumen_tnp(listado_ As String) As DataGridView
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As New DataTable
        ' Returns one row per id_tnp. The rc subquery sums c_comprometido times precio_unitario
        ' for each non-deleted Tnp work order into `importe tnp`. Because cc.id_proceso_seleccion
        ' is tested in WHERE, only asuntos whose contract row has imprimir = 1 appear, despite the
        ' LEFT JOIN. estado_ot is blank while id_ot_t_estado is 1 or less. The aliases id_tnp,
        ' numero_tnp, estado_tnp, `importe tnp`, asunto, cod_ot, Parada_Inv and subwin are read by
        ' name elsewhere in this class, so renaming one breaks the handler, filter or total that
        ' uses it.
        dt = fx.Consulta_datatable("
WITH rc as ( SELECT 
p.id_asunto,
o.id_ot,
SUM( rc.c_comprometido*p.precio_unitario) as `importe tnp`
FROM DodoM_norravex_ce_comprometido as rc 
LEFT JOIN gstpr_prod_preciario as p on rc.id_preciario=p.id_preciario
LEFT JOIN DodoM_ots as o on o.id_ot=rc.id_ot and o.f_eliminar IS NULL
WHERE rc.f_eliminar IS NULL  AND o.ot_tnp='Tnp'
GROUP BY o.id_ot)
SELECT 
t.id_tnp,
o.id_asunto,
a.asunto,
cc.cod_contrato,
t.numero_tnp,
o.id_ot,
o.cod_ot,
o.indice,
tn.tipo_not as `Parada_Inv`,
CONCAT(o.cod_ot, '-', o.indice, ' Tnp ', t.numero_tnp) as nombre,
cg.tipo_subwin as subwin,
d.descripcion,
d.certificacion,
d.estado_certificacion,
d.acta,
rc.`importe tnp`,
s.cod_supervisor,
tt.cod_ot_tnp_t_estado as estado_tnp,
if(o.id_ot_t_estado>1,te.cod_ot_t_estado,'') as estado_ot,
dt.observaciones
FROM DodoM_ots_tnps as t
LEFT JOIN DodoM_ots as o on t.id_ot=o.id_ot -- and o.f_eliminar IS NULL
LEFT JOIN DodoM_ots_datos as dt on dt.id_ot=o.id_ot AND dt.f_eliminar IS NULL
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=d.id_supervisor
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_asunto=o.id_asunto AND imprimir = 1
LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto 
LEFT JOIN DodoM_ots_tipos_estados as te on te.id_ot_t_estado=o.id_ot_t_estado
LEFT JOIN DodoM_ots_tnps_tipos_estados as tt on tt.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado
LEFT JOIN gstpr_prod_tipo_not as tn on tn.id_tipo_not=d.id_tipo_not
LEFT JOIN rc on rc.id_ot=o.id_ot
LEFT JOIN DodoM_norravex_carga as cg on cg.id_ot=o.id_ot
WHERE o.ot_tnp='Tnp' AND t.f_eliminar IS NULL AND cc.id_proceso_seleccion = " & listado_ & "
GROUP BY t.id_tnp ORDER BY o.id_asunto, t.numero_tnp ")
        ' dt_original, dt_copy and dt_filtrar end up pointing at this same DataTable object; no
        ' copy is made here. GetFiltroDatagrid later replaces dt_copy with each filter result, so a
        ' reload through this function is what clears the filters.
        dt_original = dt
        dt_copy = dt
        dt_filtrar = dt_copy

        Dim dgv_resmen_tnp As New DataGridView
        dgv_resmen_tnp = fx.crear_datagridview(dt, "dgv_resumen_tnp", 4, "0")
        dgv_resmen_tnp.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Return dgv_resmen_tnp
    End Function
    ''' <summary>
    ''' Rebuilds the listing from the database. Used by the Vista Listado and refresh buttons and
    ''' after every save. It removes and disposes whichever group is named gb_resumen_tnp, whether
    ''' it holds the grid or the summary stack, runs the query again through crear_dgv_resumen_tnp,
    ''' re-enables the row actions and recomputes the totals panel. Because the table is reloaded,
    ''' any filter in force is lost.
    ''' </summary>
    Private Sub crear_vista_listado(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_resumen_tnp As New GroupBox
        For Each windows_control As Control In fx.ObtenerControles(Of GroupBox)(Me)
            If windows_control.Name = "gb_resumen_tnp" Then
                gb_resumen_tnp = windows_control
                tlp_resumen_tnp.Controls.Remove(gb_resumen_tnp)
                gb_resumen_tnp.Dispose()
                Exit For
            End If
        Next

        'obtengo el x_listado
        Dim id_proceso_seleccion As String = Nothing
        ' The selection process is read again on every rebuild rather than kept from Load.
        id_proceso_seleccion = fx.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")


        gb_resumen_tnp = fx.crear_groupbox_generico("gb_resumen_tnp", "Listado de Tnp", "")
        Dim dgv_resumen_tnp As New DataGridView
        dgv_resumen_tnp = crear_dgv_resumen_tnp(id_proceso_seleccion)
        gb_resumen_tnp.Controls.Add(dgv_resumen_tnp)

        tlp_resumen_tnp.Controls.Add(gb_resumen_tnp, 0, 2)
        tlp_resumen_tnp.SetColumnSpan(gb_resumen_tnp, 10)
        tlp_resumen_tnp.SetRowSpan(gb_resumen_tnp, 8)

        'controlo los botones de acciones
        Dim bt_entregado As New Button
        ' bt_anular is not in this list and neither view changes it, so it stays enabled; in the
        ' summary view its handler finds no grid and stops with the no-selection message.
        For Each button As Control In fx.ObtenerControles(Of Button)(Me)
            If button.Name = "bt_entregado" Or button.Name = "bt_firmado" Or button.Name = "bt_observaciones" Then
                CType(button, Button).Enabled = True
            End If
        Next

        ' GetControlFromPosition returns Nothing for an empty cell, which the null-conditional
        ' Dispose allows for.
        Dim tlp_anterior As Control = tlp_resumen_tnp.GetControlFromPosition(3, 1)
        tlp_resumen_tnp.Controls.Remove(tlp_anterior)
        tlp_anterior?.Dispose()
        Dim tlp_resumen_ot_horas As New TableLayoutPanel
        tlp_resumen_ot_horas = crear_tlp_resumen_ot_horas()
        tlp_resumen_tnp.Controls.Add(tlp_resumen_ot_horas, 3, 1)
        tlp_resumen_tnp.SetColumnSpan(tlp_resumen_ot_horas, 2)
        tlp_resumen_tnp.SetRowSpan(tlp_resumen_ot_horas, 1)

    End Sub
    ''' <summary>
    ''' Replaces the grid with one group box per asunto of the same selection process whose contract
    ''' has imprimir = 1, each built by Control_Economico.crear_gb_ot and stacked in 250-pixel rows.
    ''' The new group keeps the name gb_resumen_tnp so crear_vista_listado can remove it later. The
    ''' totals panel is left untouched and still shows the figures of the last listing.
    ''' </summary>
    Private Sub crear_vista_resumen(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_resumen_tnp As New GroupBox
        For Each windows_control As Control In fx.ObtenerControles(Of GroupBox)(Me)
            If windows_control.Name = "gb_resumen_tnp" Then
                gb_resumen_tnp = windows_control
                tlp_resumen_tnp.Controls.Remove(gb_resumen_tnp)
                gb_resumen_tnp.Dispose()
                Exit For
            End If
        Next

        'obtengo el x_listado
        Dim id_proceso_seleccion As String = Nothing
        id_proceso_seleccion = fx.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")

        gb_resumen_tnp = fx.crear_groupbox_generico("gb_resumen_tnp", "Resumen de Tnp", "")
        Dim id_asunto_list As New List(Of String)
        id_asunto_list = fx.consulta_lista_string_campo_definido("SELECT id_asunto FROM DodoM_contrato_cliente WHERE imprimir = 1 AND id_proceso_seleccion = " & id_proceso_seleccion, "id_asunto")
        Dim tlp_asuntos_ots As New TableLayoutPanel
        ' One column with a row per asunto; the row styles from crear_tlp are cleared and replaced
        ' so that every row has a fixed 250-pixel height instead of sharing the available space.
        tlp_asuntos_ots = fx.crear_tlp(1, id_asunto_list.Count, "tlp_", 1)
        tlp_asuntos_ots.RowStyles.Clear()

        For row As Integer = 0 To tlp_asuntos_ots.RowCount - 1
            tlp_asuntos_ots.RowStyles.Add(New RowStyle(SizeType.Absolute, 250))
        Next
        Dim w As Integer = 0
        For Each id_asunto As String In id_asunto_list
            Dim cliente As New Control_Economico
            Dim gb_ots_asuntos As New GroupBox
            gb_ots_asuntos = cliente.crear_gb_ot(id_asunto)
            Dim descripcion_asunto As String = fx.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto, "asunto")
            ' The asunto description looked up above is appended to the title the box already has.
            gb_ots_asuntos.Text = gb_ots_asuntos.Text & " " & descripcion_asunto
            ' A child control with no font of its own inherits its parent's, so after the title is
            ' made 12-point bold the direct children are reset to 9-point regular.
            gb_ots_asuntos.Font = New Font("arial", 12, FontStyle.Bold)
            For Each cuadro As Control In gb_ots_asuntos.Controls
                cuadro.Font = New Font("arial", 9, FontStyle.Regular)
            Next
            tlp_asuntos_ots.Controls.Add(gb_ots_asuntos, 0, w)
            w = w + 1
        Next
        w = 0
        gb_resumen_tnp.Controls.Add(tlp_asuntos_ots)

        tlp_resumen_tnp.Controls.Add(gb_resumen_tnp, 0, 2)
        tlp_resumen_tnp.SetColumnSpan(gb_resumen_tnp, 10)
        tlp_resumen_tnp.SetRowSpan(gb_resumen_tnp, 8)

        'controlo los botones de acciones
        Dim bt_entregado As New Button
        ' These three actions read the selected rows of dgv_resumen_tnp, which does not exist in
        ' this view, so they stay disabled until crear_vista_listado turns them back on.
        For Each button As Control In fx.ObtenerControles(Of Button)(Me)
            If button.Name = "bt_entregado" Or button.Name = "bt_firmado" Or button.Name = "bt_observaciones" Then
                CType(button, Button).Enabled = False
            End If
        Next

    End Sub
    ''' <summary>
    ''' Moves the selected TNPs to state 2. It collects the id_tnp of the selected grid rows and
    ''' reads their active rows in DodoM_ots_tnps_estados. For each such row it builds one record
    ''' for that table, carrying the row's id_ot_tnp_estado, and one for DodoM_ots_tnps, keyed by
    ''' id_tnp; both carry the new state. A TNP with no active state row gets no record, and one
    ''' with several gets one record per row. crear_vista_listado runs after this handler to show
    ''' the result.
    ''' </summary>
    Private Sub guardar_entregado(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_estado As New Button
        bt_estado = sender
        Dim dgv_resumen_tnp As New DataGridView
        ' If no grid is found, as in the summary view, the empty DataGridView created above has no
        ' selected rows, so the method stops at the check below.
        For Each control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_tnp = control
                Exit For
            End If
        Next

        Dim tnp_entregado As New List(Of String)
        For Each value In dgv_resumen_tnp.SelectedRows
            ' SelectedRows lists only rows selected as a whole; cells selected without their row
            ' add nothing.
            tnp_entregado.Add(value.cells("id_tnp").value)
        Next
        If tnp_entregado.Count = 0 Then
            MsgBox("No ha seleccionado ningún tnp para modificar. Proceso cancelado")
            Exit Sub
        End If
        Dim lectura_tnp As String = ""
        For Each tnp As String In tnp_entregado
            ' Builds the IN list in reverse selection order with a trailing comma, which the
            ' Substring below removes: ids 12 then 15 give "12,", then "15,12,", and finally
            ' "15,12".
            lectura_tnp = tnp & "," & lectura_tnp
        Next
        lectura_tnp = lectura_tnp.Substring(0, (lectura_tnp.Length - 1))
        '*****************cambio de estado tnp *****************
        Dim dt_tnp As New DataTable
        dt_tnp = fx.Consulta_datatable("SELECT id_ot_tnp_estado, id_tnp FROM DodoM_ots_tnps_estados WHERE f_eliminar IS NULL and id_tnp IN (" & lectura_tnp & ")")
        Dim insert_tnp As New List(Of Hashtable)
        Dim update_tnp As New List(Of Hashtable)
        ' This is the state id this button writes; guardar_firmado writes 3 and guardar_anulado
        ' writes 4, following the same steps.
        Dim estado_tnp As Integer = 2

        For Each tnp As String In tnp_entregado
            For Each registro As DataRow In dt_tnp.Rows
                ' Every selected TNP is compared with every fetched state row, and only equal ids
                ' produce records.
                If registro("id_tnp") = tnp Then
                    'update estado actual tnp
                    Dim dc_t_insert As New Hashtable
                    dc_t_insert.Add("id_tnp", tnp)
                    ' This record keeps the existing id_ot_tnp_estado, the key column passed for
                    ' DodoM_ots_tnps_estados to update_insert_select_multiple_tabla.
                    dc_t_insert.Add("id_ot_tnp_estado", registro("id_ot_tnp_estado"))
                    dc_t_insert.Add("id_ot_tnp_t_estado", estado_tnp)
                    dc_t_insert.Add("e_crear", _auth_id)
                    dc_t_insert.Add("f_crear", Now)
                    insert_tnp.Add(dc_t_insert)

                    'insert actualizacion del nuevo estado
                    Dim dc_t_update As New Hashtable From {
                        {"id_tnp", tnp},
                        {"id_ot_tnp_t_estado", estado_tnp},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    update_tnp.Add(dc_t_update)
                End If
            Next
        Next

        ' The two lists always have the same length, so testing one covers both, and the states
        ' table is written before DodoM_ots_tnps. The confirmation message below is shown even
        ' when no state row matched and nothing was written.
        If insert_tnp.Count <> 0 Then
            fx.update_insert_select_multiple_tabla(insert_tnp, "DodoM_ots_tnps_estados", "id_ot_tnp_estado")
            fx.update_insert_select_multiple_tabla(update_tnp, "DodoM_ots_tnps", "id_tnp")
        End If
        MsgBox("Se han cambiado el estado de los tnp indicados")

    End Sub
    ''' <summary>
    ''' Follows the same steps as guardar_entregado but writes state 3 for the selected TNPs; on its
    ''' button it runs before crear_vista_listado.
    ''' </summary>
    Private Sub guardar_firmado(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_estado As New Button
        bt_estado = sender
        Dim dgv_resumen_tnp As New DataGridView
        For Each control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_tnp = control
                Exit For
            End If
        Next

        Dim tnp_entregado As New List(Of String)
        For Each value In dgv_resumen_tnp.SelectedRows
            tnp_entregado.Add(value.cells("id_tnp").value)
        Next
        If tnp_entregado.Count = 0 Then
            MsgBox("No ha seleccionado ningún tnp para modificar. Proceso cancelado")
            Exit Sub
        End If
        Dim lectura_tnp As String = ""
        For Each tnp As String In tnp_entregado
            lectura_tnp = tnp & "," & lectura_tnp
        Next
        lectura_tnp = lectura_tnp.Substring(0, (lectura_tnp.Length - 1))
        '*****************cambio de estado tnp *****************
        Dim dt_tnp As New DataTable
        dt_tnp = fx.Consulta_datatable("SELECT id_ot_tnp_estado, id_tnp FROM DodoM_ots_tnps_estados WHERE f_eliminar IS NULL and id_tnp IN (" & lectura_tnp & ")")
        Dim insert_tnp As New List(Of Hashtable)
        Dim update_tnp As New List(Of Hashtable)
        Dim estado_tnp As Integer = 3

        For Each tnp As String In tnp_entregado
            For Each registro As DataRow In dt_tnp.Rows
                If registro("id_tnp") = tnp Then
                    'update estado actual tnp
                    Dim dc_t_insert As New Hashtable
                    dc_t_insert.Add("id_tnp", tnp)
                    dc_t_insert.Add("id_ot_tnp_estado", registro("id_ot_tnp_estado"))
                    dc_t_insert.Add("id_ot_tnp_t_estado", estado_tnp)
                    dc_t_insert.Add("e_crear", _auth_id)
                    dc_t_insert.Add("f_crear", Now)
                    insert_tnp.Add(dc_t_insert)

                    'insert actualizacion del nuevo estado
                    Dim dc_t_update As New Hashtable From {
                        {"id_tnp", tnp},
                        {"id_ot_tnp_t_estado", estado_tnp},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    update_tnp.Add(dc_t_update)
                End If
            Next
        Next

        If insert_tnp.Count <> 0 Then
            fx.update_insert_select_multiple_tabla(insert_tnp, "DodoM_ots_tnps_estados", "id_ot_tnp_estado")
            fx.update_insert_select_multiple_tabla(update_tnp, "DodoM_ots_tnps", "id_tnp")
        End If
        MsgBox("Se han cambiado el estado de los tnp indicados")

    End Sub
    ''' <summary>
    ''' Writes state 4 for the selected TNPs as guardar_entregado does. It also soft-deletes each
    ''' TNP's work order in DodoM_ots by setting e_eliminar and f_eliminar. The state query joins
    ''' DodoM_ots_tnps to get each TNP's id_ot.
    ''' </summary>
    Private Sub guardar_anulado(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_estado As New Button
        bt_estado = sender
        Dim dgv_resumen_tnp As New DataGridView
        For Each control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_tnp = control
                Exit For
            End If
        Next

        Dim tnp_entregado As New List(Of String)
        For Each value In dgv_resumen_tnp.SelectedRows
            tnp_entregado.Add(value.cells("id_tnp").value)
        Next
        If tnp_entregado.Count = 0 Then
            MsgBox("No ha seleccionado ningún tnp para modificar. Proceso cancelado")
            Exit Sub
        End If
        Dim lectura_tnp As String = ""
        For Each tnp As String In tnp_entregado
            lectura_tnp = tnp & "," & lectura_tnp
        Next
        lectura_tnp = lectura_tnp.Substring(0, (lectura_tnp.Length - 1))
        '*****************cambio de estado tnp y Ot*****************
        Dim dt_tnp As New DataTable
        dt_tnp = fx.Consulta_datatable("SELECT e.id_ot_tnp_estado, e.id_tnp, t.id_ot FROM DodoM_ots_tnps_estados as e
LEFT JOIN DodoM_ots_tnps as t on t.id_tnp=e.id_tnp AND t.f_eliminar IS NULL WHERE e.f_eliminar IS NULL and e.id_tnp IN (" & lectura_tnp & ")")
        Dim insert_tnp As New List(Of Hashtable)
        Dim update_tnp As New List(Of Hashtable)
        Dim update_ot As New List(Of Hashtable)

        Dim estado_tnp As Integer = 4

        For Each tnp As String In tnp_entregado
            For Each registro As DataRow In dt_tnp.Rows
                If registro("id_tnp") = tnp Then
                    'update estado actual tnp
                    Dim dc_t_insert As New Hashtable
                    dc_t_insert.Add("id_tnp", tnp)
                    dc_t_insert.Add("id_ot_tnp_estado", registro("id_ot_tnp_estado"))
                    dc_t_insert.Add("id_ot_tnp_t_estado", estado_tnp)
                    dc_t_insert.Add("e_crear", _auth_id)
                    dc_t_insert.Add("f_crear", Now)
                    insert_tnp.Add(dc_t_insert)

                    'insert actualizacion del nuevo estado
                    Dim dc_t_update As New Hashtable From {
                        {"id_tnp", tnp},
                        {"id_ot_tnp_t_estado", estado_tnp},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    update_tnp.Add(dc_t_update)

                    ' One work-order record is added per matching state row, so a TNP with several
                    ' active state rows sends the same id_ot more than once.
                    dc_t_update = New Hashtable From {
                        {"id_ot", registro("id_ot")},
                        {"e_eliminar", _auth_id},
                        {"f_eliminar", Now},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    update_ot.Add(dc_t_update)
                End If
            Next
        Next

        ' Once a work order has f_eliminar set, the rc subquery in crear_dgv_resumen_tnp no longer
        ' matches it. On reload that TNP's `importe tnp` comes back NULL and counts as 0 in the
        ' totals. The TNP itself is still listed, because the main join to DodoM_ots does not test
        ' f_eliminar.
        If insert_tnp.Count <> 0 Then
            fx.update_insert_select_multiple_tabla(insert_tnp, "DodoM_ots_tnps_estados", "id_ot_tnp_estado")
            fx.update_insert_select_multiple_tabla(update_tnp, "DodoM_ots_tnps", "id_tnp")
            Dim upload_norravex_carga As New DataTable
            ' The work orders are written last, after both state writes, keyed on id_ot.
            fx.update_multiple_tabla(update_ot, "DodoM_ots", "id_ot", upload_norravex_carga)
        End If
        MsgBox("Se han cambiado el estado de los tnp indicados")

    End Sub
    ''' <summary>
    ''' Stores the text of tb_observaciones as the observaciones of each selected TNP's work order
    ''' in DodoM_ots_datos. Work orders that already have an active row get an update record keyed
    ''' on id_ot_datos; those without one get a new row. The text is checked before the selection,
    ''' so an empty box cancels even when rows are selected.
    ''' </summary>
    Private Sub guardar_observaciones(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_estado As New Button
        bt_estado = sender
        Dim dgv_resumen_tnp As New DataGridView
        For Each control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_tnp = control
                Exit For
            End If
        Next
        Dim texto_observaciones As String = ""
        For Each control As Control In fx.ObtenerControles(Of TextBox)(Me)
            Dim tb_observaciones As New TextBox
            If control.Name = "tb_observaciones" Then
                texto_observaciones = CType(control, TextBox).Text
                Exit For
            End If
        Next
        ' Text made only of spaces passes this check.
        If texto_observaciones.Length = 0 Then
            MsgBox("No ha introducido observaciones. Proceso cancelado")
            Exit Sub
        End If
        Dim tnp_selecionados As New List(Of String)
        For Each value In dgv_resumen_tnp.SelectedRows
            tnp_selecionados.Add(value.cells("id_tnp").value)
        Next
        If tnp_selecionados.Count = 0 Then
            MsgBox("No ha seleccionado ningún tnp para modificar. Proceso cancelado")
            Exit Sub
        End If
        Dim lectura_tnp As String = ""
        For Each tnp As String In tnp_selecionados
            lectura_tnp = tnp & "," & lectura_tnp
        Next
        lectura_tnp = lectura_tnp.Substring(0, (lectura_tnp.Length - 1))
        '*****************cambio de acta en ot_datos*****************
        Dim dt_tnp_dt As New DataTable
        ' id_ot_datos is NULL here when the work order has no active datos row, and that NULL is
        ' what selects the insert branch below.
        dt_tnp_dt = fx.Consulta_datatable("SELECT d.id_ot_datos, e.id_tnp, t.id_ot FROM DodoM_ots_tnps_estados as e
LEFT JOIN DodoM_ots_tnps as t on t.id_tnp=e.id_tnp AND t.f_eliminar IS NULL 
LEFT JOIN DodoM_ots_datos as d on d.id_ot=t.id_ot AND d.f_eliminar IS NULL WHERE e.f_eliminar IS NULL and e.id_tnp IN (" & lectura_tnp & ")")
        Dim update_obs_dt As New List(Of Hashtable)
        Dim insert_obs_dt As New List(Of Hashtable)

        For Each tnp As String In tnp_selecionados
            For Each registro As DataRow In dt_tnp_dt.Rows
                ' For each pair of a selected TNP and a fetched row, a further query re-reads the
                ' current id_ot_datos, even for rows that belong to another TNP.
                Dim id_ot As Integer = registro("id_ot")
                Dim id_ot_datos As String = fx.Consulta_string("SELECT id_ot_datos FROM DodoM_ots_datos WHERE f_eliminar IS NULL and id_ot = " & id_ot, "id_ot_datos")
                ' The update branch needs a non-empty id from that re-read; the insert branch
                ' below relies instead on the NULL coming from the joined query.
                If registro("id_tnp") = tnp AndAlso id_ot_datos.Length > 0 Then
                    'update estado actual tnp
                    Dim dc_t_update As New Hashtable From {
                        {"id_ot_datos", id_ot_datos},
                        {"observaciones", texto_observaciones},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    update_obs_dt.Add(dc_t_update)
                End If
                If registro("id_tnp") = tnp AndAlso IsDBNull(registro("id_ot_datos")) Then
                    'insert actualizacion del nuevo estado
                    Dim dc_t_insert As New Hashtable From {
                        {"id_ot", registro("id_ot")},
                        {"observaciones", texto_observaciones},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    insert_obs_dt.Add(dc_t_insert)
                End If
            Next
        Next

        If update_obs_dt.Count <> 0 Then
            fx.update_insert_select_multiple_tabla(update_obs_dt, "DodoM_ots_datos", "id_ot_datos")
        End If
        If insert_obs_dt.Count <> 0 Then
            fx.insert_multiple_tabla(insert_obs_dt, "DodoM_ots_datos")
        End If
        MsgBox("Se ha introducido las observaciones de los tnp indicados")

    End Sub

    '*************funciones para cuadros de filtro******************************
    Public Function gb_filtro_asunto() As GroupBox
        ' Builds the filter by asunto: a group box tied to dgv_resumen_tnp that holds a text box
        ' and a Filtrar button wired to filtrar_tnp. The other gb_filtro_* functions differ only
        ' in names and titles.
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        'groupbox del control de descargas asunto
        Dim gb_filtro_tnp As New GroupBox
        gb_filtro_tnp = fx.crear_groupbox_generico("gb_filtro_tnp", "Filtrar tnp por asunto", "dgv_resumen_tnp")
        Dim tlp_filtro_tnp As New TableLayoutPanel
        tlp_filtro_tnp = fx.crear_tlp(1, 2, "Tlp_filtro_tnp", 1)
        'creo los cuadros textbox y las label
        Dim asunto_ As New TextBox 'el primer control
        ' The text box name must equal a column name of the listing ("asunto" here), because
        ' GetFiltroDatagrid filters only the column whose name matches the box.
        asunto_ = fx.crear_cuadro_herramienta(2, "asunto", "", 1, 1)
        'boton de filtro 
        Dim bt_filtrar_tnp As New Button
        ' The button is created with "System.String". filtrar_tnp passes the button's Tag to
        ' GetFiltroDatagrid as a type name, and the filtered column must have exactly that
        ' DataType.
        bt_filtrar_tnp = fx.crear_cuadro_herramienta(5, "bt_filtro_tnp", "Filtrar", "System.String", 1)
        AddHandler bt_filtrar_tnp.Click, AddressOf filtrar_tnp

        tlp_filtro_tnp.Controls.Add(asunto_, 0, 0)
        tlp_filtro_tnp.Controls.Add(bt_filtrar_tnp, 0, 1)
        gb_filtro_tnp.Controls.Add(tlp_filtro_tnp)

        Return gb_filtro_tnp
    End Function
    Public Function gb_filtro_por_ot() As GroupBox
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        'groupbox del control de descargas Ot
        Dim gb_filtro_tnp_ot As New GroupBox
        gb_filtro_tnp_ot = fx.crear_groupbox_generico("gb_filtro_tnp_ot", "Filtrar tnp por ot", "dgv_resumen_tnp")
        Dim tlp_filtro_tnp_ot As New TableLayoutPanel
        tlp_filtro_tnp_ot = fx.crear_tlp(1, 2, "Tlp_filtro_tnp_ot", 1)
        'creo los cuadros textbox y las label
        Dim cod_ot_ As New TextBox 'el primer control
        ' Named cod_ot to match the work-order code column of the listing.
        cod_ot_ = fx.crear_cuadro_herramienta(2, "cod_ot", "", 1, 1)
        'boton de filtro 
        Dim filtrar_tnp_ot As New Button
        filtrar_tnp_ot = fx.crear_cuadro_herramienta(5, "bt_filtro_tnp_ot", "Filtrar", "System.String", 1)
        AddHandler filtrar_tnp_ot.Click, AddressOf filtrar_tnp

        tlp_filtro_tnp_ot.Controls.Add(cod_ot_, 0, 0)
        tlp_filtro_tnp_ot.Controls.Add(filtrar_tnp_ot, 0, 1)
        gb_filtro_tnp_ot.Controls.Add(tlp_filtro_tnp_ot)

        Return gb_filtro_tnp_ot
    End Function
    Public Function gb_filtro_por_estado() As GroupBox
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        'groupbox del control de descargas Ot
        Dim gb_filtro_tnp_estado As New GroupBox
        gb_filtro_tnp_estado = fx.crear_groupbox_generico("gb_filtro_tnp_estado", "Filtrar tnp por estado", "dgv_resumen_tnp")
        Dim tlp_filtro_tnp_ot As New TableLayoutPanel
        tlp_filtro_tnp_ot = fx.crear_tlp(1, 2, "Tlp_filtro_tnp_ot", 1)
        'creo los cuadros textbox y las label
        Dim cod_ot_ As New TextBox 'el primer control
        ' Named estado_tnp to match the state alias, so this box filters on the state text shown
        ' in the grid.
        cod_ot_ = fx.crear_cuadro_herramienta(2, "estado_tnp", "", 1, 1)
        'boton de filtro 
        Dim filtrar_tnp_ot As New Button
        filtrar_tnp_ot = fx.crear_cuadro_herramienta(5, "bt_filtro_tnp_estado", "Filtrar", "System.String", 1)
        AddHandler filtrar_tnp_ot.Click, AddressOf filtrar_tnp

        tlp_filtro_tnp_ot.Controls.Add(cod_ot_, 0, 0)
        tlp_filtro_tnp_ot.Controls.Add(filtrar_tnp_ot, 0, 1)
        gb_filtro_tnp_estado.Controls.Add(tlp_filtro_tnp_ot)

        Return gb_filtro_tnp_estado
    End Function
    Public Function gb_filtro_por_tipo_ot() As GroupBox
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        'groupbox del control de descargas Ot
        Dim gb_filtro_tipo_ot As New GroupBox
        gb_filtro_tipo_ot = fx.crear_groupbox_generico("gb_filtro_tipo_ot", "Filtrar tnp por tipo Ot (Parada-Inversión)", "dgv_resumen_tnp")
        Dim tlp_filtro_tipo_ot As New TableLayoutPanel
        tlp_filtro_tipo_ot = fx.crear_tlp(1, 2, "Tlp_filtro_tipo_ot", 1)
        'creo los cuadros textbox y las label
        Dim tipo_ot_ As New TextBox 'el primer control
        ' Named Parada_Inv to match the alias given to tn.tipo_not in the listing query.
        tipo_ot_ = fx.crear_cuadro_herramienta(2, "Parada_Inv", "", 1, 1)
        'boton de filtro 
        Dim filtrar_tipo_ot As New Button
        filtrar_tipo_ot = fx.crear_cuadro_herramienta(5, "bt_filtro_tipo_ot", "Filtrar", "System.String", 1)
        AddHandler filtrar_tipo_ot.Click, AddressOf filtrar_tnp

        tlp_filtro_tipo_ot.Controls.Add(tipo_ot_, 0, 0)
        tlp_filtro_tipo_ot.Controls.Add(filtrar_tipo_ot, 0, 1)
        gb_filtro_tipo_ot.Controls.Add(tlp_filtro_tipo_ot)

        Return gb_filtro_tipo_ot
    End Function
    Public Function gb_filtro_por_subwin() As GroupBox
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        'groupbox del control de descargas Ot
        Dim gb_subwin As New GroupBox
        gb_subwin = fx.crear_groupbox_generico("gb_filtro_subwin", "Filtrar tnp por Subwin", "dgv_resumen_tnp")
        Dim tlp_filtro_subwin As New TableLayoutPanel
        tlp_filtro_subwin = fx.crear_tlp(1, 2, "Tlp_filtro_subwin", 1)
        'creo los cuadros textbox y las label
        Dim subwin As New TextBox 'el primer control
        ' Named subwin to match the alias given to cg.tipo_subwin in the listing query.
        subwin = fx.crear_cuadro_herramienta(2, "subwin", "", 1, 1)
        'boton de filtro 
        Dim filtrar_subwin As New Button
        filtrar_subwin = fx.crear_cuadro_herramienta(5, "bt_filtro_subwin", "Filtrar", "System.String", 1)
        AddHandler filtrar_subwin.Click, AddressOf filtrar_tnp

        tlp_filtro_subwin.Controls.Add(subwin, 0, 0)
        tlp_filtro_subwin.Controls.Add(filtrar_subwin, 0, 1)
        gb_subwin.Controls.Add(tlp_filtro_subwin)

        Return gb_subwin
    End Function
    ''' <summary>
    ''' Handles all five Filtrar buttons. It finds the button's parent group, the text box inside it
    ''' and the grid whose Name equals that group's Tag. It filters dt_copy through
    ''' GetFiltroDatagrid, binds the result through a new BindingSource and sorts it by numero_tnp.
    ''' Errors are reported in a message. The totals panel is rebuilt after the Try in both cases,
    ''' so it matches whatever rows the grid ends up showing.
    ''' </summary>
    Private Sub filtrar_tnp(sender As Button, e As EventArgs)
        'Esta función vale para filtrar los grupobox creados al iniciar el formulario
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cx As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_filtrar As New Button
        bt_filtrar = sender

        Try

            'datos de boton, textbox y datagridview
            Dim gb_padre As New GroupBox
            gb_padre = fx.gb_padre(bt_filtrar)
            Dim tb_filtro As New TextBox
            ' Keeps the last text box found; each filter group holds exactly one.
            For Each cuadro As TextBox In fx.ObtenerControles(Of TextBox)(gb_padre)
                tb_filtro = cuadro
            Next
            Dim dgv_filtro As New DataGridView
            For Each windowcontrol As Control In fx.ObtenerControles(Of DataGridView)(Me)
                ' If no grid matches the Tag, the new DataGridView above is used, and the result
                ' is bound to a grid that is not on the form.
                If windowcontrol.Name = gb_padre.Tag Then
                    dgv_filtro = windowcontrol
                    Exit For
                End If
            Next

            Dim dt_filtro As New DataTable
            dt_filtro = GetFiltroDatagrid(tb_filtro, bt_filtrar.Tag)

            Dim bs_filtro As New BindingSource
            bs_filtro.DataSource = dt_filtro
            dgv_filtro.DataSource = bs_filtro
            ' Sorting throws if numero_tnp is missing, and that lands in the Catch.
            dgv_filtro.Sort(dgv_filtro.Columns("numero_tnp"), System.ComponentModel.ListSortDirection.Ascending)

        Catch ex As Exception
            MsgBox("No se puede realizar la búsqueda por: " & ex.Message)
        End Try

        ' Kept outside the Try so that the totals follow the current grid even after a failed
        ' filter.
        Dim tlp_anterior As Control = tlp_resumen_tnp.GetControlFromPosition(3, 1)
        tlp_resumen_tnp.Controls.Remove(tlp_anterior)
        tlp_anterior?.Dispose()
        Dim tlp_resumen_ot_horas As New TableLayoutPanel
        tlp_resumen_ot_horas = crear_tlp_resumen_ot_horas()
        tlp_resumen_tnp.Controls.Add(tlp_resumen_ot_horas, 3, 1)
        tlp_resumen_tnp.SetColumnSpan(tlp_resumen_ot_horas, 2)
        tlp_resumen_tnp.SetRowSpan(tlp_resumen_ot_horas, 1)

    End Sub
    'funcion de filtro , recibe como parametro el textbox de orden y el control gtype asociado a la columna que se 'ha definido en el datagridview
    Public Function GetFiltroDatagrid(tb As TextBox, gtype As String) As DataTable  'filtro en el datagridview
        Dim newDt As New DataTable
        ' newDt is a copy used only to list the columns.
        newDt = dt_copy.Copy
        ' The text is split on single spaces, so a double space gives an empty word, and an empty
        ' word yields like '%%', which matches every non-null value.
        Dim palabras = tb.Text.ToString.Split(" ").Count
        Dim str As String = ""
        Dim cadena As String = ""
        Dim concatenar As String = ""
        For i = 0 To palabras - 1
            ' Single quotes are doubled so that a word like a'b becomes a''b inside the quoted
            ' pattern.
            Dim split_ = tb.Text.ToString.Split(" ")(i).Replace("'", "''")
            If i = 0 Then
                Dim j As Integer = 0
                For Each column_ As DataColumn In newDt.Columns
                    concatenar = column_.ColumnName
                    ' At most one column can match, since column names are unique; if none matches
                    ' on the first word, str stays empty and cadena becomes "()".
                    If tb.Name = concatenar And column_.DataType Is Type.GetType(gtype) Then
                        If j = 0 Then
                            str = concatenar & " like '%" & split_ & "%'"
                        Else
                            str = str & " or " & concatenar & " like '%" & split_ & "%'"
                        End If

                        j += 1
                    End If
                Next
                cadena = "(" & str & ")"
            Else
                Dim j As Integer = 0
                For Each column_ As DataColumn In newDt.Columns
                    concatenar = column_.ColumnName
                    If tb.Name = concatenar And column_.DataType Is Type.GetType(gtype) Then
                        If j = 0 Then
                            str = concatenar & " like '%" & split_ & "%'"
                        Else
                            str = str & " or " & concatenar & " like '%" & split_ & "%'"
                        End If
                        j += 1
                    End If
                Next
                cadena += "and (" & str & ")"
            End If
        Next
        Dim v_newdt As DataTable
        v_newdt = dt_copy.Clone()
        ' After the loops, concatenar holds the name of the table's last column, which Select uses
        ' as the sort order; filtrar_tnp re-sorts by numero_tnp anyway. dt_copy is replaced only
        ' after Select succeeds, so an expression error keeps the previous filter state.
        For Each Row As DataRow In dt_copy.Select(cadena, concatenar)
            v_newdt.ImportRow(Row)
        Next

        ' The empty case is tested after the Select, and the Select result is then discarded.
        If tb.Text = "" Then
            dt_copy = dt_original.Copy
        Else
            dt_copy = v_newdt.Copy
        End If

        Return dt_copy
    End Function

    ''' <summary>
    ''' Builds the totals panel from the rows that dgv_resumen_tnp currently shows, so after a
    ''' filter the totals cover only the filtered rows. Labels fill columns 0-1, amounts column 2
    ''' and counts column 3. Rows 1 to 5 hold the overall total, signed, pending signature, annulled
    ''' and open, in that order, and row 0 stays empty.
    ''' </summary>
    Public Function crear_tlp_resumen_ot_horas() As TableLayoutPanel

        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cx As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tlp_resumen_ot_horas As New TableLayoutPanel
        tlp_resumen_ot_horas = fx.crear_tlp(4, 6, "tlp_resumen_tnp", 1)

        Dim lb_total_importe, lb_firmados, lb_pte_firma, lb_anulados, lb_abierto As New Label
        lb_total_importe = fx.crear_cuadro_herramienta(4, "lb_total_importe", "Total Importe", 1, 1)
        lb_firmados = fx.crear_cuadro_herramienta(4, "lb_firmados", "Total Firmados", 2, 1)
        lb_pte_firma = fx.crear_cuadro_herramienta(4, "lb_pte_firma", "Total Pte. Firma", 3, 1)
        lb_anulados = fx.crear_cuadro_herramienta(4, "lb_anulados", "Total Anulados", 4, 1)
        lb_abierto = fx.crear_cuadro_herramienta(4, "lb_abierto", "Total Abiertos", 11, 1)


        Dim tb_total_importe, tb_firmados, tb_pte_firma, tb_anulados, tb_abierto As New Label
        tb_total_importe = fx.crear_cuadro_herramienta(4, "tb_total_importe", "", 5, 0)
        tb_firmados = fx.crear_cuadro_herramienta(4, "tb_firmados", "", 6, 0)
        tb_pte_firma = fx.crear_cuadro_herramienta(4, "tb_pte_firma", "", 7, 0)
        tb_anulados = fx.crear_cuadro_herramienta(4, "tb_anulados", "", 8, 0)
        tb_abierto = fx.crear_cuadro_herramienta(4, "tb_abierto", "", 10, 0)

        Dim tb_total_cuenta, tb_firmados_cuenta, tb_pte_firma_cuenta, tb_anulados_cuenta, tb_abierto_cuenta As New Label
        tb_total_cuenta = fx.crear_cuadro_herramienta(4, "tb_total_cuenta", "", 5, 0)
        tb_firmados_cuenta = fx.crear_cuadro_herramienta(4, "tb_firmados_cuenta", "", 6, 0)
        tb_pte_firma_cuenta = fx.crear_cuadro_herramienta(4, "tb_pte_firma_cuenta", "", 7, 0)
        tb_anulados_cuenta = fx.crear_cuadro_herramienta(4, "tb_anulados_cuenta", "", 8, 0)
        tb_abierto_cuenta = fx.crear_cuadro_herramienta(4, "tb_abierto_cuenta", "", 9, 0)

        '*****************variables y calculos*********************
        Dim total_importe As Double = 0
        Dim total_firmados As Double = 0
        Dim total_pte_firma As Double = 0
        Dim total_anulados As Double = 0
        Dim total_abiertos As Double = 0

        Dim total_cuenta As Double = 0
        Dim firmados_cuenta As Double = 0
        Dim pte_firma_cuenta As Double = 0
        Dim anulados_cuenta As Double = 0
        Dim abierto_cuenta As Double = 0

        Dim dgv_tnp As New DataGridView
        For Each control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If control.Name = "dgv_resumen_tnp" Then
                dgv_tnp = control
                Exit For
            End If
        Next
        For row As Integer = 0 To dgv_tnp.RowCount - 1
            ' A NULL importe counts as 0, so rows of 100.50, NULL and 20 add up to 120.50.
            Dim import_ As Double = IIf(IsDBNull(dgv_tnp("importe tnp", row).Value), 0, dgv_tnp("importe tnp", row).Value)
            Dim estado_tnp As Object = dgv_tnp("estado_tnp", row).Value
            ' The states are matched by their exact text from cod_ot_tnp_t_estado. Anulado rows
            ' add only to the Anulados figures, not to the overall total. Any other text is
            ' ignored.
            If estado_tnp = "Abierto" Then
                total_cuenta += 1
                total_importe += import_
                abierto_cuenta += 1
                total_abiertos += import_
            ElseIf estado_tnp = "TNP pendiente de firma" Then
                total_cuenta += 1
                total_importe += import_
                pte_firma_cuenta += 1
                total_pte_firma += import_
            ElseIf estado_tnp = "TNP firmado" Then
                total_cuenta += 1
                total_importe += import_
                firmados_cuenta += 1
                total_firmados += import_
            ElseIf estado_tnp = "TNP Anulado" Then
                anulados_cuenta += 1
                total_anulados += import_
            End If

        Next
        ' Format uses the current culture's separators, so 1234.5 shows as "1,234.50" or
        ' "1.234,50" depending on the machine settings.
        tb_total_importe.Text = Format(CDec(total_importe), "##,##0.00")
        tb_firmados.Text = Format(CDec(total_firmados), "##,##0.00")
        tb_pte_firma.Text = Format(CDec(total_pte_firma), "##,##0.00")
        tb_anulados.Text = Format(CDec(total_anulados), "##,##0.00")
        tb_abierto.Text = Format(CDec(total_abiertos), "##,##0.00")

        ' Counts use the same two-decimal format, so 3 rows show as 3 followed by the decimal
        ' separator and 00.
        tb_total_cuenta.Text = Format(CDec(total_cuenta), "##,##0.00")
        tb_firmados_cuenta.Text = Format(CDec(firmados_cuenta), "##,##0.00")
        tb_pte_firma_cuenta.Text = Format(CDec(pte_firma_cuenta), "##,##0.00")
        tb_anulados_cuenta.Text = Format(CDec(anulados_cuenta), "##,##0.00")
        tb_abierto_cuenta.Text = Format(CDec(abierto_cuenta), "##,##0.00")


        '********************AQUI DEFINO LOS GROUPBOX QUE VAN EN CADA CONTROL O FILA DEL TABLELAYOUT
        tlp_resumen_ot_horas.Controls.Add(lb_total_importe, 0, 1)
        tlp_resumen_ot_horas.SetColumnSpan(lb_total_importe, 2)
        tlp_resumen_ot_horas.Controls.Add(lb_firmados, 0, 2)
        tlp_resumen_ot_horas.SetColumnSpan(lb_firmados, 2)
        tlp_resumen_ot_horas.Controls.Add(lb_pte_firma, 0, 3)
        tlp_resumen_ot_horas.SetColumnSpan(lb_pte_firma, 2)
        tlp_resumen_ot_horas.Controls.Add(lb_anulados, 0, 4)
        tlp_resumen_ot_horas.SetColumnSpan(lb_anulados, 2)
        tlp_resumen_ot_horas.Controls.Add(lb_abierto, 0, 5)
        tlp_resumen_ot_horas.SetColumnSpan(lb_abierto, 2)

        tlp_resumen_ot_horas.Controls.Add(tb_total_importe, 2, 1)
        tlp_resumen_ot_horas.Controls.Add(tb_firmados, 2, 2)
        tlp_resumen_ot_horas.Controls.Add(tb_pte_firma, 2, 3)
        tlp_resumen_ot_horas.Controls.Add(tb_anulados, 2, 4)
        tlp_resumen_ot_horas.Controls.Add(tb_abierto, 2, 5)

        tlp_resumen_ot_horas.Controls.Add(tb_total_cuenta, 3, 1)
        tlp_resumen_ot_horas.Controls.Add(tb_firmados_cuenta, 3, 2)
        tlp_resumen_ot_horas.Controls.Add(tb_pte_firma_cuenta, 3, 3)
        tlp_resumen_ot_horas.Controls.Add(tb_anulados_cuenta, 3, 4)
        tlp_resumen_ot_horas.Controls.Add(tb_abierto_cuenta, 3, 5)

        Return tlp_resumen_ot_horas
    End Function
    ''' <summary>
    ''' Exports the table behind dgv_resumen_tnp through Formatos_Excel.generar_resumen_tnp, after
    ''' making sure the Listado_Tnp folder exists.
    ''' </summary>
    Private Sub imprimir_resumen_tnp_(sender As Object, e As EventArgs)
        Dim fx As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gx As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim ruta_imprimir As String = "C:\Solvirel_dodom\Tnp\Listado_Tnp"
        If Not (IO.Directory.Exists(ruta_imprimir)) Then
            IO.Directory.CreateDirectory(ruta_imprimir)
        End If

        Dim dgv_resumen_tnp As New DataGridView
        For Each windows_control As Control In fx.ObtenerControles(Of DataGridView)(Me)
            If windows_control.Name = "dgv_resumen_tnp" Then
                dgv_resumen_tnp = windows_control
                Exit For
            End If
        Next

        ' In the summary view no grid is found, so the empty DataGridView above has no DataSource
        ' and the export stops here.
        If dgv_resumen_tnp.DataSource Is Nothing Then
            MsgBox("No hay listado de tnp para imprimir")
            Exit Sub
        End If
        Dim listado_tnp As New BindingSource
        ' The DataSource is read as a BindingSource, the way filtrar_tnp binds it, and the
        ' DataTable beneath it is what gets exported.
        listado_tnp = dgv_resumen_tnp.DataSource

        Dim dt_tnp As New DataTable
        Dim dt_tnp_original As New DataTable
        ' A copy is exported because a DataTable can belong to only one DataSet, and the copy
        ' leaves the grid's own table untouched; it holds the rows in table order, not in the
        ' grid's sort order.
        dt_tnp = CType(listado_tnp.DataSource, DataTable).Copy

        Dim DS_imprimir As New DataSet
        DS_imprimir.Tables.Add(dt_tnp)

        gx.generar_resumen_tnp(DS_imprimir)

    End Sub

End Class
