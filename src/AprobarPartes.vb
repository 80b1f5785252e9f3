' Drives a WinForms window for reviewing work reports (partes) through numbered states and for
' exporting attendance data. Each list refresh (partes_pendientes, Ver_todos_Click, filtro_partes)
' replaces the panel named tlp_partes_pendientes inside gb_partes_ptes with one button per result
' row, and every button is wired to seleccionar_boton. The current selection lives only in button
' Tag values: 1 marks the chosen button and 0 marks the rest. bt_aprobar_Click and bt_cerrar_Click
' find the parte to act on by scanning for that Tag. Approval rewrites a state row to 2, and
' closing accepts only state 2, copies the hour rows through InsertarNobita and then writes state
' 3. A separate button runs the attendance query on a worker thread and saves the result as an
' .xlsx file under the folder created on load.
Imports MySqlConnector
Imports System.IO

Public Class AprobarPartes

    ''' <summary>
    ''' These three values go to every Funciones, Consultas and helper constructor in this form.
    ''' _asunto is also the id looked up for the window title and an argument of the attendance
    ''' query.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Load calls Crear_directorio twice and keeps the second result, so this ends up holding the
    ''' control_presencia folder path with a trailing backslash.
    ''' </summary>
    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    ''' <summary>
    ''' gb_ver_partes fills a local list of the same name, not this field.
    ''' </summary>
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    ''' <summary>
    ''' Sets the title from the asunto name and builds the initial list. It shows rb_nobita only for
    ''' the two listed _auth_id values and makes sure the export folders exist.
    ''' </summary>
    Private Sub AprobarPartes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As String = funcion.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = Me.Text & " " & consulta
        partes_pendientes()
        Dim auth As String = _auth_id
        Select Case auth
            Case "5647", "5711"
                rb_nobita.Visible = True
        End Select
        _ruta = Crear_directorio("C:\Solvirel_dodom\Partes_trabajo")
        ' The second result, the control_presencia folder, is what _ruta keeps and is the folder
        ' consulta_control_presencia_dodo writes into.
        _ruta = Crear_directorio("C:\Solvirel_dodom\Partes_trabajo\control_presencia")
        ' Wired at runtime once per Load, so each click on bt_presencia starts one export run.
        AddHandler bt_presencia.MouseClick, AddressOf consulta_control_presencia_dodo
    End Sub

    ''' <summary>
    ''' Creates the folder only when it is missing, then returns ruta &amp; "\". That way a file
    ''' name can be appended directly, and an existing folder is left as is.
    ''' </summary>
    Private Function Crear_directorio(ruta As String) As String
        ' Comprobar si la carpeta existe
        If Not Directory.Exists(ruta) Then
            ' La carpeta no existe, así que la creamos
            Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

    ''' <summary>
    ''' Shows the default list by passing "#", "#", "#" and "1" to Consultas.partes_pendientes.
    ''' These are the same slots filtro_partes fills with a responsible id and the state taken from
    ''' the clicked filter button. Afterwards it rebuilds the filter box at cell (4,0).
    ''' </summary>
    Public Sub partes_pendientes()
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dt As DataTable = funcion.Consulta_datatable(consulta.partes_pendientes("#", "#", "#", "1"))
        Dim numfilas As Integer = dt.Rows.Count
        ' Lista para almacenar los controles
        Dim controles As List(Of TableLayoutPanel) = Me.ObtenerControles(Of TableLayoutPanel)(gb_partes_ptes)
        Dim tlp_pp As TableLayoutPanel
        ' Any earlier list panel is removed by name first, so repeated refreshes don't stack
        ' panels inside gb_partes_ptes.
        For Each ctrl In controles
            tlp_pp = New TableLayoutPanel
            tlp_pp = ctrl
            If tlp_pp.Name = "tlp_partes_pendientes" Then
                gb_partes_ptes.Controls.Remove(tlp_pp)
            End If
        Next
        Dim tlp_tareas_asunto As New TableLayoutPanel
        tlp_tareas_asunto.AutoScroll = True
        tlp_tareas_asunto.Name = "tlp_partes_pendientes"
        tlp_tareas_asunto.ColumnCount = 1
        ' Since \ binds tighter than +, an odd count gives numfilas \ 1 + 1 and an even one gives
        ' numfilas. For example, 5 rows give 6 grid rows, 4 give 4, and each row is fixed at 25
        ' pixels.
        tlp_tareas_asunto.RowCount = IIf(numfilas Mod 2 <> 0, numfilas \ tlp_tareas_asunto.ColumnCount + 1, numfilas \ tlp_tareas_asunto.ColumnCount)
        For i As Integer = 0 To tlp_tareas_asunto.ColumnCount - 1
            ' Percent styles are relative, so 1 / 1 gives the single column the full width.
            tlp_tareas_asunto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tareas_asunto.ColumnCount))
        Next
        For i As Integer = 0 To tlp_tareas_asunto.RowCount - 1
            tlp_tareas_asunto.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tlp_tareas_asunto.Dock = DockStyle.Fill
        Dim row As Integer = 0
        Dim column As Integer = 0
        For Each fila As DataRow In dt.Rows
            Dim boton As New Button
            ' The button Name holds the id_parte text, which seleccionar_boton and the approve and
            ' close handlers read back with CInt. Its Text holds the parte label that
            ' seleccionar_boton splits on "/".
            boton = funcion.crear_cuadro_herramienta(5, fila.Item("id_parte").ToString, fila.Item("parte").ToString, 0, 1)
            boton.Dock = DockStyle.Fill
            AddHandler boton.MouseClick, AddressOf seleccionar_boton
            tlp_tareas_asunto.Controls.Add(boton, column, row)
            ' column runs 0, 1, 2, 3 before row advances. The first four buttons land at (0,0)
            ' through (3,0) and the fifth at (0,1).
            If column > 2 Then
                column = 0
                row += 1
            Else
                column += 1
            End If
        Next
        gb_partes_ptes.Controls.Add(tlp_tareas_asunto)
        Dim gb_ver As New GroupBox
        ' gb_ver_partes first removes whatever sits at (4,0), so each call replaces the filter box
        ' instead of adding a second one.
        gb_ver = gb_ver_partes()
        Me.tlp_aprobar_partes.Controls.Add(gb_ver, 4, 0)
        Me.tlp_aprobar_partes.SetColumnSpan(gb_ver, 2)
        Me.tlp_aprobar_partes.SetRowSpan(gb_ver, 2)
    End Sub

    Private Sub AprobarPartes_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed

    End Sub

    ''' <summary>
    ''' Replaces the detail grid in gb_parte with one built from consulta_subasuntos for the given
    ''' id. seleccionar_boton passes the id parsed from the button Name.
    ''' </summary>
    Public Sub ver_parte(id_parte As Integer)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim controles As List(Of DataGridView) = Me.ObtenerControles(Of DataGridView)(gb_parte)
        Dim dgv As DataGridView
        ' Every grid found is removed first, so only the new detail grid remains.
        For Each ctrl In controles
            dgv = New DataGridView
            dgv = ctrl
            gb_parte.Controls.Remove(dgv)
        Next
        Dim dt As New DataTable
        dt = funcion.Consulta_datatable(consulta.consulta_subasuntos(id_parte))
        Dim datagrid As New DataGridView
        datagrid = funcion.crear_datagridview(dt, "dgv_partes", 1, id_parte)
        gb_parte.Controls.Add(datagrid)
    End Sub

    ''' <summary>
    ''' Clears Tag and colour on every button under the clicked button's grandparent, which is the
    ''' container of the list panel. It then marks this button with Tag 1 and PaleGreen, and that
    ''' Tag 1 is the only record of the selection the approve and close handlers use.
    ''' </summary>
    Public Sub seleccionar_boton(sender As Button, e As MouseEventArgs)
        Dim boton As New Button
        boton = sender
        Dim ContainerPadre As New GroupBox
        ContainerPadre = boton.Parent.Parent
        Dim controles As List(Of Button) = Me.ObtenerControles(Of Button)(ContainerPadre)
        For Each boton_borde In controles
            boton_borde.Tag = 0
            boton_borde.BackColor = SystemColors.Control
        Next
        boton.BackColor = Color.PaleGreen
        boton.Tag = 1
        ver_parte(CInt(boton.Name))
        ' Text is expected as "responsible / date / id", the shape built by CONCAT_WS in
        ' Ver_todos_Click. Index 2 fills the id label, index 1 is parsed and reformatted to
        ' dd-MM-yyyy, and index 0 is the responsible; "NAME / <date> / 37" shows 37 as the id.
        lb_id_parte_visible_dato.Text = boton.Text.Split("/")(2).Trim
        lb_fecha_parte_visible_dato.Text = Format(Date.Parse(boton.Text.Split("/")(1).Trim), "dd-MM-yyyy")
        lb_responsable_parte_visible_dato.Text = boton.Text.Split("/")(0).Trim
    End Sub

    ' Función genérica para obtener todos los controles de un contenedor
    Public Function ObtenerControles(Of T As Control)(contenedor As Control) As List(Of T)
        ' Searches depth-first, adding a match before its own descendants and still searching
        ' inside matched controls. A GroupBox holding a panel with three buttons yields those
        ' three buttons.
        Dim lista As New List(Of T)
        For Each ctrl As Control In contenedor.Controls
            If TypeOf ctrl Is T Then
                lista.Add(CType(ctrl, T))
            End If
            ' Si el control también contiene otros controles, busca en ellos de forma recursiva
            lista.AddRange(ObtenerControles(Of T)(ctrl))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Closes the selected parte only if a state row with id_tipo_estado 2 exists for it; otherwise
    ''' it shows the message asking for approval first. Hour rows are copied only while
    ''' id_parte_nobita is still empty. When that field is already set, nothing is written and no
    ''' message appears.
    ''' </summary>
    Private Sub bt_cerrar_Click(sender As Object, e As EventArgs) Handles bt_cerrar.Click
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim botn_seleccionado As New Button
        Dim cod_parte_dodom As Integer
        ' Takes the first button with Tag 1. With none selected, cod_parte_dodom stays 0.
        For Each ctrl As Control In Me.ObtenerControles(Of Button)(gb_partes_ptes)
            If ctrl.Tag = 1 Then
                botn_seleccionado = ctrl
                cod_parte_dodom = CInt(botn_seleccionado.Name)
                Exit For
            End If
        Next
        Dim cod_parte_nobita_comprobacion As String = funcion.Consulta_string("SELECT id_estado_parte FROM DodoM_estados_parte WHERE f_eliminar IS NULL AND id_tipo_estado = 2 and id_parte = " & cod_parte_dodom, "id_estado_parte")
        If cod_parte_nobita_comprobacion <> "" Then
            Dim datos_parte As New DataTable
            Dim cod_parte_nobita As String
            datos_parte = funcion.Consulta_datatable("SELECT DATE_FORMAT(fecha,'%Y-%m-%d') as fecha, responsable, id_parte_nobita FROM DodoM_partes_horas WHERE f_eliminar IS NULL AND id_parte = " & cod_parte_dodom)
            Dim cod_empleado As Integer
            Dim fecha As String
            ' Only the first header row is read, and fecha arrives already formatted as yyyy-MM-dd
            ' by DATE_FORMAT.
            For Each dr As Object In datos_parte.Rows
                cod_empleado = dr("responsable").ToString
                fecha = dr("fecha")
                cod_parte_nobita = dr("id_parte_nobita").ToString
                Exit For
            Next
            ' Built from the header's responsible and date before the empty id_parte_nobita check
            ' decides whether any insert happens.
            Dim insertar_nobita As New InsertarNobita(_asunto, _auth_id, _id_cliente, cod_empleado, fecha)
            If cod_parte_nobita = "" Then
                cod_parte_dodom = CInt(botn_seleccionado.Name)
                Dim num_empleados As Integer = 0
                Dim tabla_empleados As New DataTable
                tabla_empleados = funcion.Consulta_datatable(consulta.datos_parte_nobita(cod_parte_dodom))
                For Each dr As Object In tabla_empleados.Rows
                    ' Makes one insertarBBDD call per row of datos_parte_nobita, all under the
                    ' header date. num_empleados counts those rows for the final message, so 3
                    ' rows report 3 empleados.
                    insertar_nobita.insertarBBDD(dr("cod_empleado"), dr("id_subasunto"), fecha, dr("id_tipo_hora"), dr("HR"))
                    num_empleados += 1
                Next
                Dim tabla_dodom_status As New DataTable
                tabla_dodom_status.Columns.Add("id_tipo_estado")
                tabla_dodom_status.Columns.Add("e_crear")
                tabla_dodom_status.Columns.Add("f_crear")
                ' The state row found by the check above is rewritten to state 3, stamped with
                ' _auth_id and the current time.
                tabla_dodom_status.Rows.Add(3, _auth_id, Now)
                cod_parte_nobita_comprobacion = funcion.update_insert_select_tabla(tabla_dodom_status, "DodoM_estados_parte", "id_estado_parte", cod_parte_nobita_comprobacion)
                Dim datoParteNobita As New DataTable
                datoParteNobita.Columns.Add("id_parte_nobita")
                datoParteNobita.Columns.Add("e_crear")
                datoParteNobita.Columns.Add("f_crear")
                ' The id produced by the inserts is read from insertar_nobita and stored on this
                ' parte's DodoM_partes_horas row. Because the check above reads that column, a
                ' second close of the same parte skips the inserts.
                cod_parte_nobita = insertar_nobita.id_parte_nobita
                datoParteNobita.Rows.Add(cod_parte_nobita, _auth_id, Now)
                cod_parte_nobita = funcion.update_tabla(datoParteNobita, "DodoM_partes_horas", "id_parte", cod_parte_dodom)
                MsgBox("Se ha completado la subida del parte " & cod_parte_dodom & " con " & num_empleados & " empleados.")
                ' Recreates all list buttons with the default filter, which also drops the
                ' selection.
                partes_pendientes()
            End If
        Else
            MsgBox("El parte tiene que ser aprobado antes de cerrarlo.")
        End If
    End Sub
    ''' <summary>
    ''' Approves the selected parte. cont counts buttons with Tag 1, and the last one found sets
    ''' cod_parte_dodom. The state row returned for consulta_estado_parte(..., 1) is rewritten to 2,
    ''' the state bt_cerrar_Click requires. If no row comes back, nothing is written and the "not
    ''' approved" message shows.
    ''' </summary>
    Private Sub bt_aprobar_Click(sender As Object, e As EventArgs) Handles bt_aprobar.Click
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim botn_seleccionado As New Button
        Dim cod_parte_dodom As Integer
        Dim cont As Integer = 0
        For Each ctrl As Control In Me.ObtenerControles(Of Button)(gb_partes_ptes)
            If ctrl.Tag = 1 Then
                botn_seleccionado = ctrl
                cod_parte_dodom = CInt(botn_seleccionado.Name)
                cont += 1
            End If
        Next
        Dim cod_parte_nobita As String = funcion.Consulta_string(consulta.consulta_estado_parte(cod_parte_dodom, 1), "id_estado_parte")
        If cod_parte_nobita <> "" Then
            Dim tabla_dodom_status As New DataTable
            tabla_dodom_status.Columns.Add("id_tipo_estado")
            tabla_dodom_status.Columns.Add("e_crear")
            tabla_dodom_status.Columns.Add("f_crear")
            tabla_dodom_status.Rows.Add(2, _auth_id, Now)
            cod_parte_nobita = funcion.update_insert_select_tabla(tabla_dodom_status, "DodoM_estados_parte", "id_estado_parte", cod_parte_nobita)
            MsgBox("El parte está aprobado.")
        Else
            MsgBox("El parte no se ha aprobado.")
        End If

    End Sub

    Private Sub Ver_todos_Click(sender As Object, e As EventArgs) Handles bt_todos.Click
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        ' Ignores the filter box and lists every parte in state 1 or 2 whose summed hours exceed
        ' 0, ordered by date and then responsible. The parte column is the "name / date / id" text
        ' that seleccionar_boton splits.
        Dim dt As DataTable = funcion.Consulta_datatable("SELECT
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
	    p.f_eliminar IS NULL AND e.id_tipo_estado IN (1,2) GROUP BY em.nombre_completo, p.fecha, p.id_parte HAVING total_horas > 0 ORDER BY fecha ASC, responsable ASC")
        Dim numfilas As Integer = dt.Rows.Count
        Dim controles As List(Of TableLayoutPanel) = Me.ObtenerControles(Of TableLayoutPanel)(gb_partes_ptes)
        Dim tlp_pp As TableLayoutPanel
        For Each ctrl In controles
            tlp_pp = New TableLayoutPanel
            tlp_pp = ctrl
            If tlp_pp.Name = "tlp_partes_pendientes" Then
                gb_partes_ptes.Controls.Remove(tlp_pp)
            End If
        Next
        Dim tlp_tareas_asunto As New TableLayoutPanel
        tlp_tareas_asunto.AutoScroll = True
        tlp_tareas_asunto.Name = "tlp_partes_pendientes"
        tlp_tareas_asunto.ColumnCount = 1
        tlp_tareas_asunto.RowCount = IIf(numfilas Mod 2 <> 0, numfilas \ tlp_tareas_asunto.ColumnCount + 1, numfilas \ tlp_tareas_asunto.ColumnCount)
        For i As Integer = 0 To tlp_tareas_asunto.ColumnCount - 1
            tlp_tareas_asunto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tareas_asunto.ColumnCount))
        Next
        For i As Integer = 0 To tlp_tareas_asunto.RowCount - 1
            tlp_tareas_asunto.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tlp_tareas_asunto.Dock = DockStyle.Fill
        Dim row As Integer = 0
        Dim column As Integer = 0
        For Each fila As DataRow In dt.Rows
            Dim boton As New Button
            boton = funcion.crear_cuadro_herramienta(5, fila.Item("id_parte").ToString, fila.Item("parte").ToString, 0, 1)
            boton.Dock = DockStyle.Fill
            AddHandler boton.MouseClick, AddressOf seleccionar_boton
            tlp_tareas_asunto.Controls.Add(boton, column, row)
            If column > 2 Then
                column = 0
                row += 1
            Else
                column += 1
            End If
        Next
        gb_partes_ptes.Controls.Add(tlp_tareas_asunto)
        ' The old grid and labels are cleared because the button that was selected no longer
        ' exists after the rebuild.
        Dim controles_dgv As List(Of DataGridView) = Me.ObtenerControles(Of DataGridView)(gb_parte)
        Dim dgv As DataGridView
        For Each ctrl In controles_dgv
            dgv = New DataGridView
            dgv = ctrl
            gb_parte.Controls.Remove(dgv)
        Next
        lb_id_parte_visible_dato.ResetText()
        lb_fecha_parte_visible_dato.ResetText()
        lb_responsable_parte_visible_dato.ResetText()
    End Sub

    ''' <summary>
    ''' Builds a 4x4 filter panel with three state buttons, a blank button, and a responsible
    ''' textbox above a hidden ListBox used for autocomplete. All four buttons call filtro_partes.
    ''' </summary>
    Public Function gb_ver_partes() As GroupBox

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Removing the control at (4,0) first keeps a single filter box, and partes_pendientes
        ' adds the new one back at that cell.
        tlp_aprobar_partes.Controls.Remove(tlp_aprobar_partes.GetControlFromPosition(4, 0))
        Dim gb_filtrar_partes As New GroupBox
        gb_filtrar_partes = funcion.crear_groupbox_generico("gb_filtrar_partes", "Filtro de Partes", "")
        Dim tlp_filtrar_partes As New TableLayoutPanel
        tlp_filtrar_partes = funcion.crear_tlp(4, 4, "tlp_filtrar_partes", 0)
        Dim bt_pendiente_aprobar As New Button
        Dim bt_pendiente_cerrar As New Button
        Dim bt_ver_cerrados As New Button
        Dim bt_libre As New Button
        ' The labels pair 1 with pending approval, 2 with pending close and 3 with closed. This
        ' matches bt_aprobar_Click writing 2 and bt_cerrar_Click requiring 2 and writing 3.
        bt_pendiente_aprobar = funcion.crear_cuadro_herramienta(5, "bt_pendiente_aprobacion", "Pte. Aprobación", "1", 1)
        bt_pendiente_aprobar.Dock = DockStyle.Fill
        AddHandler bt_pendiente_aprobar.MouseClick, AddressOf filtro_partes
        bt_pendiente_cerrar = funcion.crear_cuadro_herramienta(5, "bt_pendiente_cerrar", "Pte. Cerrar", "2", 1)
        bt_pendiente_cerrar.Dock = DockStyle.Fill
        AddHandler bt_pendiente_cerrar.MouseClick, AddressOf filtro_partes
        bt_ver_cerrados = funcion.crear_cuadro_herramienta(5, "bt_cerrados", "Ver cerrados", "3", 1)
        bt_ver_cerrados.Dock = DockStyle.Fill
        AddHandler bt_ver_cerrados.MouseClick, AddressOf filtro_partes
        bt_libre = funcion.crear_cuadro_herramienta(5, "bt_libre", "", "0", 1)
        bt_libre.Dock = DockStyle.Fill
        AddHandler bt_libre.MouseClick, AddressOf filtro_partes
        Dim consulta As String = "SELECT DISTINCT em.cod_empleado as id,UPPER(em.nombre_completo) AS cod
  FROM DodoM_partes_horas AS p
	LEFT JOIN DodoM_partes_horas_datos AS d ON d.id_parte=p.id_parte AND d.f_eliminar IS NULL
	LEFT JOIN empleados AS em ON em.cod_empleado = p.responsable 
  WHERE p.f_eliminar IS NULL AND p.fecha >= '2024-03-01' GROUP BY em.nombre_completo, p.fecha ORDER BY responsable ASC"
        ' This local shadows the field of the same name. It supplies both the textbox's first
        ' value and the Empleado autocomplete list.
        Dim todosEmpleados As New List(Of String)
        todosEmpleados = funcion.consulta_lista_string(consulta)
        Dim inputResponsable As New TextBox
        inputResponsable = funcion.crear_cuadro_herramienta(2, "tb_responsable", "", 0, 1)
        inputResponsable.Font = New Font("Tahoma", 10, FontStyle.Bold, GraphicsUnit.Pixel)
        ' The textbox starts on the first employee, so a filter click narrows the list to that
        ' responsible unless the text is cleared.
        If todosEmpleados.Count > 0 Then
            inputResponsable.Text = todosEmpleados(0)
        End If
        Dim listResponsable As New ListBox With {
                .Name = "lbx_responsable",
                .Visible = False,
                .Dock = DockStyle.Fill
        }
        ' Empleado gets the same list and supplies the three handlers that drive the textbox and
        ' the hidden list.
        Dim ag_responsable As New Empleado(_auth_id, todosEmpleados, Now)
        AddHandler inputResponsable.TextChanged, AddressOf ag_responsable.tb_TextChanged
        AddHandler inputResponsable.Click, AddressOf ag_responsable.input_Click
        AddHandler listResponsable.KeyUp, AddressOf ag_responsable.lista_autocomplete_KeyUp

        tlp_filtrar_partes.Controls.Add(bt_pendiente_aprobar, 0, 0)
        tlp_filtrar_partes.Controls.Add(bt_pendiente_cerrar, 1, 0)
        tlp_filtrar_partes.Controls.Add(bt_ver_cerrados, 2, 0)
        tlp_filtrar_partes.Controls.Add(bt_libre, 3, 0)
        tlp_filtrar_partes.Controls.Add(inputResponsable, 0, 1)
        tlp_filtrar_partes.SetColumnSpan(inputResponsable, 4)
        tlp_filtrar_partes.Controls.Add(listResponsable, 0, 2)
        tlp_filtrar_partes.SetRowSpan(listResponsable, 2)
        tlp_filtrar_partes.SetColumnSpan(listResponsable, 4)
        gb_filtrar_partes.Controls.Add(tlp_filtrar_partes)
        Return gb_filtrar_partes
    End Function

    ''' <summary>
    ''' Filters the list by the clicked button's Tag, used as the state, and by the responsible in
    ''' tb_responsable, then clears the detail view.
    ''' </summary>
    Private Sub filtro_partes(sender As Object, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_estado As New Button
        bt_estado = sender
        Dim gb_filtrar_partes As GroupBox
        Dim input_responsable As TextBox
        Dim controles_partes As List(Of TableLayoutPanel) = Me.ObtenerControles(Of TableLayoutPanel)(gb_partes_ptes)
        Dim tlp_pp As TableLayoutPanel
        For Each ctrl In controles_partes
            tlp_pp = New TableLayoutPanel
            tlp_pp = ctrl
            If tlp_pp.Name = "tlp_partes_pendientes" Then
                gb_partes_ptes.Controls.Remove(tlp_pp)
            End If
        Next
        gb_filtrar_partes = New GroupBox
        ' The filter box and its textbox are found by name. If either is missing, the placeholder
        ' TextBox with empty Text stays in place and responsible remains "#".
        Dim controles_groupbox As List(Of GroupBox) = Me.ObtenerControles(Of GroupBox)(tlp_aprobar_partes)
        For Each ctrl In controles_groupbox
            If ctrl.Name = "gb_filtrar_partes" Then
                gb_filtrar_partes = ctrl
            End If
        Next
        input_responsable = New TextBox
        Dim internal_controles As List(Of TextBox) = Me.ObtenerControles(Of TextBox)(gb_filtrar_partes)
        For Each per_control In internal_controles
            If per_control.Name = "tb_responsable" Then
                input_responsable = per_control
            End If
        Next
        Dim estado_parte As Integer = bt_estado.Tag
        Dim responsable As String = "#" ' Si al consultar se espera un número se poner 1 para no poner ningún empleado.
        If input_responsable.Text <> "" Then
            ' id_dato turns the textbox text into the responsible value the query expects.
            responsable = funcion.id_dato(input_responsable.Text)
        End If
        Dim dt As DataTable = funcion.Consulta_datatable(consulta.partes_pendientes(responsable, "#", "#", estado_parte))
        Dim numfilas As Integer = dt.Rows.Count
        Dim tlp_tareas_asunto As New TableLayoutPanel
        tlp_tareas_asunto.AutoScroll = True
        tlp_tareas_asunto.Name = "tlp_partes_pendientes"
        tlp_tareas_asunto.ColumnCount = 1
        tlp_tareas_asunto.RowCount = IIf(numfilas Mod 2 <> 0, numfilas \ tlp_tareas_asunto.ColumnCount + 1, numfilas \ tlp_tareas_asunto.ColumnCount)
        For i As Integer = 0 To tlp_tareas_asunto.ColumnCount - 1
            tlp_tareas_asunto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tareas_asunto.ColumnCount))
        Next
        For i As Integer = 0 To tlp_tareas_asunto.RowCount - 1
            tlp_tareas_asunto.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tlp_tareas_asunto.Dock = DockStyle.Fill
        Dim row As Integer = 0
        Dim column As Integer = 0
        For Each fila As DataRow In dt.Rows
            Dim boton As New Button
            boton = funcion.crear_cuadro_herramienta(5, fila.Item("id_parte").ToString, fila.Item("parte").ToString, 0, 1)
            boton.Dock = DockStyle.Fill
            AddHandler boton.MouseClick, AddressOf seleccionar_boton
            tlp_tareas_asunto.Controls.Add(boton, column, row)
            If column > 2 Then
                column = 0
                row += 1
            Else
                column += 1
            End If
        Next
        gb_partes_ptes.Controls.Add(tlp_tareas_asunto)
        Dim controles_dgv As List(Of DataGridView) = Me.ObtenerControles(Of DataGridView)(gb_parte)
        Dim dgv As DataGridView
        For Each ctrl In controles_dgv
            dgv = New DataGridView
            dgv = ctrl
            gb_parte.Controls.Remove(dgv)
        Next
        lb_id_parte_visible_dato.ResetText()
        lb_fecha_parte_visible_dato.ResetText()
        lb_responsable_parte_visible_dato.ResetText()
    End Sub
    ''' <summary>
    ''' Runs the query synchronously on the calling thread and returns an already completed Task.
    ''' Connection and reader are disposed when the Using blocks end, including on an exception.
    ''' </summary>
    Private Function EjecutarConsulta(sql As String) As Task(Of DataTable)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As New DataTable()
        Dim cnx As New Conexion(Nothing)
        Dim cadenaConexion As String = cnx.ConnectionStringCompleta
        Using connection As New MySqlConnection(cadenaConexion)
            connection.Open()
            Using dataReader As MySqlDataReader = New MySqlCommand(sql, connection).ExecuteReader()
                dt.Load(dataReader)
            End Using
        End Using
        Return Task.FromResult(dt)
    End Function
    ''' <summary>
    ''' Checking rb_nobita forces rb_hr and clears rb_dodo and rb_hcl, so rb_nobita is never left
    ''' combined with rb_hcl. Unchecking it restores rb_dodo with rb_hr.
    ''' </summary>
    Private Sub rb_nobita_Click(sender As Object, e As EventArgs) Handles rb_nobita.Click
        If rb_nobita.Checked Then
            rb_dodo.Checked = False
            rb_hr.Checked = True
            rb_hcl.Checked = False
        ElseIf Not rb_nobita.Checked Then
            rb_dodo.Checked = True
            rb_hr.Checked = True
            rb_hcl.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' The cross rule from the other side: choosing Hcl forces the JalnoVio origin.
    ''' </summary>
    Private Sub rb_hcl_Click(sender As Object, e As EventArgs) Handles rb_hcl.Click
        If rb_hcl.Checked Then
            rb_hr.Checked = False
            rb_nobita.Checked = False
            rb_dodo.Checked = True
        ElseIf Not rb_hcl.Checked Then
            rb_hr.Checked = True
            rb_nobita.Checked = False
            rb_dodo.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Exports attendance for the dtp_inicio to dtp_fin range using the checked radio in
    ''' tlp_tipo_horas and in tlp_origen. Each panel must have a checked radio, because
    ''' FirstOrDefault returns Nothing otherwise and AccessibleDescription is then read from it.
    ''' </summary>
    Private Async Sub consulta_control_presencia_dodo(sender As Object, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim fechaInicio As String = dtp_inicio.Value.ToString("yyyy-MM-dd")
        Dim fechaFin As String = dtp_fin.Value.ToString("yyyy-MM-dd")
        '' Recuperar los radios hr/hcl
        Dim rb_tipo_hora As New RadioButton
        rb_tipo_hora = tlp_tipo_horas.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        '' Recuperar los radio Dodo/Nobita
        Dim rb_origen_datos As New RadioButton
        rb_origen_datos = tlp_origen.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        ' The value passed to the query is the AccessibleDescription, not the visible Text. For
        ' example, rb_dodo shows "JalnoVio" but passes "DodoM", and rb_hr passes "hr".
        Dim tipo_hora As String = rb_tipo_hora.AccessibleDescription
        Dim origen_datos As String = rb_origen_datos.AccessibleDescription
        Dim expresion As String = consulta.consulta_control_presencia(fechaInicio, fechaFin, _asunto, tipo_hora, origen_datos)
        ' Task.Run given a function that returns Task(Of DataTable) unwraps it, so Await yields
        ' the DataTable while the query runs off the UI thread. The export below resumes on the UI
        ' thread.
        Dim resultado As DataTable = Await Task.Run(Function() EjecutarConsulta(expresion))
        ' The path combines origin, hour type and today's date, for example
        ' control_presencia_DodoM_hr_<yyyy-MM-dd>.xlsx. Runs on the same day with the same radios
        ' therefore target the same file name.
        Dim ruta As String = "C:\Solvirel_dodom\Partes_trabajo\control_presencia\control_presencia_" & origen_datos & "_" & tipo_hora & "_" & Now.ToString("yyyy-MM-dd") & ".xlsx"
        Dim formato As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        ' Only a True return from ExportarDataTableAExcel counts as success; any other result
        ' shows the cancel message.
        If formato.ExportarDataTableAExcel(resultado, ruta, "Hoja1", "contro_presencia") = True Then
            MsgBox("Proceso terminado")
        Else
            MsgBox("Se ha producido un error.proceso cancelado")
        End If
    End Sub

End Class
