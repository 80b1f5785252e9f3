''' <summary>
''' Windows form for matching hour entries to ot rows within one asunto. Load builds two toolbars.
''' Their buttons call cruzar_ot_horas, which loads an ot grid and an hours grid side by side in
''' tlp_casar_horas_ot. The other handlers write the selected rows back to DodoM_partes_horas_datos
''' or DodoM_ots_fechas through Funciones. Controls are not kept in fields: each handler finds them
''' again by Name inside gb_ots, gb_horas or the whole form, so the names given at creation link the
''' methods together. The grid builders fill the shared dt_* tables, and the filter boxes read and
''' replace them; the summary panel and the selected-hours total are recomputed from grid contents.
''' _asunto, _auth_id and _id_cliente must be set before the form loads, because every Funciones and
''' Consultas instance and the title query use them.
''' </summary>
Public Class Casar_horas_ot
    Public _id_cliente As String
    ''' <summary>
    ''' _asunto is concatenated straight into SQL text in Load and cargar_tlp_ot, so it must hold a
    ''' valid numeric id before the form is shown.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' Besides going to every Funciones and Consultas constructor, _auth_id is written as e_crear
    ''' on the rows updated or inserted by casar_horas and casar_inicio_fin_ot.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    'Variables de filtro
    Public dt_original As DataTable = New DataTable
    ''' <summary>
    ''' crear_dtg_ot points dt_filtrar at the same table object it binds to the ot grid, and
    ''' filtering never reassigns it, so every search selects from the full loaded result;
    ''' dt_original, declared just above, holds an independent copy used to restore dt_copy when the
    ''' search text is empty.
    ''' </summary>
    Public dt_filtrar As DataTable = New DataTable
    ''' <summary>
    ''' dt_copy holds the ot rows from the last text search; GetFiltroDatagrid reads its schema and
    ''' replaces it with each new result.
    ''' </summary>
    Public dt_copy As DataTable = New DataTable
    ''' <summary>
    ''' The three _hr tables play the same roles for the hours grid and are refilled by
    ''' crear_dtg_horas or crear_dtg_horas_de_ot_eliminadas, whichever ran last.
    ''' </summary>
    Public dt_original_hr As DataTable = New DataTable
    Public dt_filtrar_hr As DataTable = New DataTable
    Public dt_copy_hr As DataTable = New DataTable

    ''' <summary>
    ''' Builds two 10x5 panels: tlp, named tlp_ot, goes into gb_ots with the date, the price and the
    ''' load buttons, and tlp_horas goes into gb_horas with the assignment, split, search and
    ''' recovery tools; the data grids are only created when a load button is clicked.
    ''' </summary>
    Private Sub Casar_horas_ot_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'Cambio texto
        Dim s_asunto As String = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = Me.Text & " " & s_asunto

        'Creamos TableLayoutPanel
        Dim tlp As New TableLayoutPanel
        tlp.Location = New Point(1, 1)
        tlp.Name = "tlp_ot"
        ' Percent styles act as relative weights, so 1/10 per column and 1/5 per row give equal
        ' shares of the docked panel.
        tlp.ColumnCount = 10
        tlp.RowCount = 5
        tlp.AutoSize = True
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp.RowCount))
        Next
        For j As Integer = 0 To tlp.ColumnCount - 1
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next
        tlp.Dock = DockStyle.Fill

        Dim tlp_horas As New TableLayoutPanel
        tlp_horas.Location = New Point(1, 1)
        tlp_horas.Name = "tlp_horas"
        tlp_horas.ColumnCount = 10
        tlp_horas.RowCount = 5
        tlp_horas.AutoSize = True
        tlp_horas.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp_horas.RowCount - 1
            tlp_horas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_horas.RowCount))
        Next

        For j As Integer = 0 To tlp_horas.ColumnCount - 1
            tlp_horas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_horas.ColumnCount))
        Next
        tlp_horas.Dock = DockStyle.Fill

        'Creamos los controles
        Dim lb_fecha As New Label
        ' The first argument of crear_cuadro_herramienta picks the control kind, matching the
        ' declared types throughout this class: 4 for labels, 3 for the date picker, 2 for text
        ' boxes, 5 for buttons and 9 for the list box.
        lb_fecha = funciones.crear_cuadro_herramienta(4, "lb_fecha", "Fecha", "", 1)
        Dim dtp_fecha As New DateTimePicker
        dtp_fecha = funciones.crear_cuadro_herramienta(3, "dtp_fecha", "", "", 1)
        Dim lb_precio As New Label
        lb_precio = funciones.crear_cuadro_herramienta(4, "lb_precio", "Precio hora", "", 1)
        Dim tb_precio As New TextBox
        ' tb_precio starts at 85, and cruzar_ot_horas falls back to the same value when the box
        ' does not hold a number.
        tb_precio = funciones.crear_cuadro_herramienta(2, "tb_precio", "85", "", 1)
        'Boton generador
        Dim bt_cruzar As New Button
        bt_cruzar = funciones.crear_cuadro_herramienta(5, "bt_cruzar", "", "Genera las tablas de ot y horas para casar", 1)
        Dim gimg = "checkverde"
        bt_cruzar.BackgroundImage = My.Resources.ResourceManager.GetObject(gimg)
        bt_cruzar.BackgroundImageLayout = ImageLayout.Zoom
        bt_cruzar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_cruzar.Click, AddressOf cruzar_ot_horas

        ' Both cruzar buttons share one handler, which tells them apart by Name; this name makes
        ' it use a fixed early date instead of the picker's date.
        Dim bt_cruzar_ver_todos_dias As New Button
        bt_cruzar_ver_todos_dias = funciones.crear_cuadro_herramienta(5, "bt_cruzar_ver_todos_dias", "", "Genera las tablas de ot y horas para casar y muestra todos los partes pendientes de asignar", 1)
        gimg = "descripcion_trabajos"
        bt_cruzar_ver_todos_dias.BackgroundImage = My.Resources.ResourceManager.GetObject(gimg)
        bt_cruzar_ver_todos_dias.BackgroundImageLayout = ImageLayout.Zoom
        bt_cruzar_ver_todos_dias.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_cruzar_ver_todos_dias.Click, AddressOf cruzar_ot_horas

        Dim bt_inicio_fin As New Button
        bt_inicio_fin = funciones.crear_cuadro_herramienta(5, "bt_inicio_fin", "", "traslada fecha de incio y fin a bbdd segun inicio y fin de los trabajos", 1)
        gimg = "Fin1"
        bt_inicio_fin.BackgroundImage = My.Resources.ResourceManager.GetObject(gimg)
        bt_inicio_fin.BackgroundImageLayout = ImageLayout.Zoom
        bt_inicio_fin.TextImageRelation = TextImageRelation.ImageAboveText
        ' bt_inicio_fin acts on whatever ot rows are selected in the ot grid, so it needs a prior
        ' load.
        AddHandler bt_inicio_fin.Click, AddressOf casar_inicio_fin_ot

        'Boton generador
        Dim bt_casar As New Button
        bt_casar = funciones.crear_cuadro_herramienta(5, "bt_casar", "", "Casa la ot seleccionada con los trabajadores seleccionados", 1)
        gimg = "checkverde"
        bt_casar.BackgroundImage = My.Resources.ResourceManager.GetObject(gimg)
        bt_casar.BackgroundImageLayout = ImageLayout.Zoom
        bt_casar.TextImageRelation = TextImageRelation.ImageAboveText
        ' bt_casar needs both grids loaded and exactly one ot row selected; casar_horas checks the
        ' selection.
        AddHandler bt_casar.Click, AddressOf casar_horas
        'input para texto
        Dim lb_horas_seleccionadas As New Label
        lb_horas_seleccionadas = funciones.crear_cuadro_herramienta(4, "lb_horas_seleccionadas", "Hcl selec", "", 0)
        'input para texto
        Dim tb_horas_seleccionadas As New TextBox
        ' tb_horas_seleccionadas is filled by sumatorio whenever the hours grid selection changes;
        ' its Name is how sumatorio finds it.
        tb_horas_seleccionadas = funciones.crear_cuadro_herramienta(2, "tb_horas_seleccionadas", "", "", 0)
        'Boton generador
        Dim bt_ot_eliminadas_horas As New Button
        bt_ot_eliminadas_horas = funciones.crear_cuadro_herramienta(5, "bt_ot_eliminadas_con_hr_hcl", "Ot eliminadas", "Obtiene los datos de ot eliminadas con hr o hcl para reubicar las horas", 1)
        AddHandler bt_ot_eliminadas_horas.Click, AddressOf filtrar_ot_eliminadas_con_horas
        'Boton generador
        Dim bt_filtrar_ot As New Button
        bt_filtrar_ot = funciones.crear_cuadro_herramienta(5, "bt_filtrar_ot", "Filtrar Ot", "Obtiene los datos de la ot para poder cambiarle las horas", 1)
        AddHandler bt_filtrar_ot.Click, AddressOf rellenar_grid_con_ot_filtrada
        'Tlp generador
        Dim tlp_ot As New TableLayoutPanel
        ' cargar_tlp_ot supplies the tb_ot search box that rellenar_grid_con_ot_filtrada later
        ' finds by name inside gb_horas.
        tlp_ot = cargar_tlp_ot()
        'Groupbox generador
        Dim gb_dividir_horas As New GroupBox
        gb_dividir_horas = crear_gb_dividir_horas()
        'Groupbox generador
        Dim gb_recuperar_empleado_en_parte_cliente As New GroupBox
        gb_recuperar_empleado_en_parte_cliente = crear_gb_recuperar_empleado_en_parte_cliente()

        'Agregamos los controles
        tlp.Controls.Add(lb_fecha, 0, 0)
        tlp.Controls.Add(dtp_fecha, 1, 0)
        tlp.Controls.Add(lb_precio, 0, 1)
        tlp.Controls.Add(tb_precio, 1, 1)


        tlp.Controls.Add(bt_cruzar, 2, 0)
        tlp.SetRowSpan(bt_cruzar, 2)

        tlp.Controls.Add(bt_cruzar_ver_todos_dias, 3, 0)
        tlp.SetRowSpan(bt_cruzar_ver_todos_dias, 2)

        tlp.Controls.Add(bt_inicio_fin, 4, 0)
        tlp.SetRowSpan(bt_inicio_fin, 2)

        tlp_horas.Controls.Add(bt_casar, 10, 0)
        tlp_horas.SetRowSpan(bt_casar, 2)

        tlp_horas.Controls.Add(tb_horas_seleccionadas, 5, 1)
        tlp_horas.SetRowSpan(tb_horas_seleccionadas, 2)

        tlp_horas.Controls.Add(lb_horas_seleccionadas, 4, 1)

        tlp_horas.Controls.Add(tlp_ot, 8, 1)
        tlp_horas.SetColumnSpan(tlp_ot, 2)
        tlp_horas.SetRowSpan(tlp_ot, 4)

        tlp_horas.Controls.Add(bt_ot_eliminadas_horas, 6, 0)
        tlp_horas.SetColumnSpan(bt_ot_eliminadas_horas, 2)
        tlp_horas.Controls.Add(bt_filtrar_ot, 8, 0)
        tlp_horas.SetColumnSpan(bt_filtrar_ot, 2)
        tlp_horas.Controls.Add(gb_dividir_horas, 6, 1)
        tlp_horas.SetColumnSpan(gb_dividir_horas, 2)
        tlp_horas.SetRowSpan(gb_dividir_horas, 2)
        tlp_horas.Controls.Add(gb_recuperar_empleado_en_parte_cliente, 6, 3)
        tlp_horas.SetColumnSpan(gb_recuperar_empleado_en_parte_cliente, 2)
        tlp_horas.SetRowSpan(gb_recuperar_empleado_en_parte_cliente, 2)

        ' The panels are attached last; their Name values, tlp_ot and tlp_horas, are what later
        ' handlers search for inside gb_ots and gb_horas.
        gb_ots.Controls.Add(tlp)
        gb_horas.Controls.Add(tlp_horas)

    End Sub

    ''' <summary>
    ''' Reloads both grids. It reads the date and price from gb_ots, removes the previous grids and
    ''' filter boxes, builds new ot and hours grids with their filter boxes and places them, and
    ''' only then rebuilds the summary panel from the new ot grid.
    ''' </summary>
    Private Sub cruzar_ot_horas(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_cruzar = New Button
        ' sender is the clicked button; only its Name is used, to pick the date mode.
        bt_cruzar = sender

        ' Recuperamos el control dtp_fecha
        Dim dtp_fecha = New DateTimePicker
        For Each ctrl As Control In funciones.ObtenerControles(Of DateTimePicker)(gb_ots)
            If ctrl.Name = "dtp_fecha" Then
                dtp_fecha = ctrl
                Exit For
            End If
        Next
        ' Recuperamos el control tb_precio
        Dim tb_precio As New TextBox
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(gb_ots)
            If ctrl.Name = "tb_precio" Then
                tb_precio = ctrl
                Exit For
            End If
        Next
        'Esta linea es para eliminar un control repetido 
        tlp_casar_horas_ot.Controls.Remove(tlp_casar_horas_ot.GetControlFromPosition(0, 3))
        tlp_casar_horas_ot.Controls.Remove(tlp_casar_horas_ot.GetControlFromPosition(10, 3))

        'Transformamos la fecha
        Dim fecha = dtp_fecha.Value.ToString("yyyy-MM-dd")
        ' The price is passed on as text; a non-numeric entry such as abc is ignored and 85 is
        ' sent, while 90 replaces it.
        Dim precio_hora = "85"
        'Verificamos que haya valor en el cuadro
        If IsNumeric(tb_precio.Text) Then
            precio_hora = tb_precio.Text
        End If

        If bt_cruzar.Name = "bt_cruzar_ver_todos_dias" Then
            ' With this name the queries receive a fixed early date instead of the date picked in
            ' dtp_fecha.
            fecha = "2000-01-01"
        End If
        Dim dtg_ot As New DataGridView
        Dim dtg_horas As New DataGridView
        dtg_ot = crear_dtg_ot(fecha, precio_hora)
        ' -1 goes as the ot id here, where rellenar_grid_con_ot_filtrada passes a real id to the
        ' same builder.
        dtg_horas = crear_dtg_horas(fecha, -1)
        'Vamos a poner los datagridview sobre un tablelayout, y necesitamos el nombre, asi que vamos a recerarlo
        Dim tlp_ot As New TableLayoutPanel
        ' The panel found here is the main panel that Load added to gb_ots under the name tlp_ot,
        ' not the tlp_filtro_ot search panel.
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_ots)
            If ctrl.Name = "tlp_ot" Then
                tlp_ot = ctrl
                Exit For
            End If
        Next

        'Ahora que ya tenemos la variable la usamos utilizando posiciones de filas columnas 
        If Not IsDBNull(tlp_ot.GetControlFromPosition(0, 3)) Then
            tlp_ot.Controls.Remove(tlp_ot.GetControlFromPosition(0, 3))
        End If

        If Not IsDBNull(tlp_ot.GetControlFromPosition(2, 3)) Then
            tlp_ot.Controls.Remove(tlp_ot.GetControlFromPosition(2, 3))
        End If

        'Creamos el groupbox filtrar
        Dim gb_cod_ot As New GroupBox
        ' Each filter box ties a text box named after a grid column to that grid; the tag, ot or
        ' horas, later decides which shared tables GetFiltroDatagrid uses.
        gb_cod_ot = crear_gb_filtro("cod_ot", "filtrar Ot", "System.String", "ot", dtg_ot)
        Dim gb_objetivo_hcl As New GroupBox
        gb_objetivo_hcl = crear_gb_filtro("objetivo_hcl", "filtrar horas objetivo", "System.String", "ot", dtg_ot)

        'Vamos a poner las gb filtro sobre un tablelayout, y necesitamos el nombre, asi que vamos a recerarlo
        Dim tlp_horas As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_horas)
            If ctrl.Name = "tlp_horas" Then
                tlp_horas = ctrl
                Exit For
            End If
        Next

        'Ahora que ya tenemos la variable la usamos utilizando posiciones de filas columnas 
        If Not IsDBNull(tlp_horas.GetControlFromPosition(0, 3)) Then
            tlp_horas.Controls.Remove(tlp_horas.GetControlFromPosition(0, 3))
        End If

        If Not IsDBNull(tlp_horas.GetControlFromPosition(2, 3)) Then
            tlp_horas.Controls.Remove(tlp_horas.GetControlFromPosition(2, 3))
        End If

        'Creamos el groupbox filtrar
        Dim gb_responsable As New GroupBox
        ' The box kept in gb_responsable filters column oficial, and gb_oficial filters
        ' responsable; only the campo argument decides the column.
        gb_responsable = crear_gb_filtro("oficial", "filtrar Oficial", "System.String", "horas", dtg_horas)
        Dim gb_oficial As New GroupBox
        gb_oficial = crear_gb_filtro("responsable", "filtrar Responsable", "System.String", "horas", dtg_horas)

        'Agregamos los datagrid al tlp
        tlp_ot.Controls.Add(gb_cod_ot, 0, 3)
        tlp_ot.SetRowSpan(gb_cod_ot, 2)
        tlp_ot.SetColumnSpan(gb_cod_ot, 2)

        tlp_ot.Controls.Add(gb_objetivo_hcl, 2, 3)
        tlp_ot.SetRowSpan(gb_objetivo_hcl, 2)
        tlp_ot.SetColumnSpan(gb_objetivo_hcl, 2)


        tlp_horas.Controls.Add(gb_responsable, 0, 3)
        tlp_horas.SetRowSpan(gb_responsable, 2)
        tlp_horas.SetColumnSpan(gb_responsable, 2)

        tlp_horas.Controls.Add(gb_oficial, 2, 3)
        tlp_horas.SetRowSpan(gb_oficial, 2)
        tlp_horas.SetColumnSpan(gb_oficial, 2)


        'AÑadimos el datagridview en una tabla

        Me.tlp_casar_horas_ot.Controls.Add(dtg_ot, 0, 3)
        ' The ot grid takes columns 0 to 9 and the hours grid columns 10 to 19, both starting at
        ' row 3 and spanning 12 rows.
        Me.tlp_casar_horas_ot.SetColumnSpan(dtg_ot, 10)
        Me.tlp_casar_horas_ot.SetRowSpan(dtg_ot, 12)

        Me.tlp_casar_horas_ot.Controls.Add(dtg_horas, 10, 3)
        Me.tlp_casar_horas_ot.SetColumnSpan(dtg_horas, 10)
        Me.tlp_casar_horas_ot.SetRowSpan(dtg_horas, 12)

        'Por alguna razon ahora hay que generar despues las variables

        Dim tlp_resumen As New TableLayoutPanel

        ' The summary panel at (6,0) is rebuilt rather than updated, because
        ' crear_tlp_resumen_ot_horas creates new labels each time.
        tlp_ot.Controls.Remove(tlp_ot.GetControlFromPosition(6, 0))


        ' This must run after dtg_ot has been added to the form: crear_tlp_resumen_ot_horas finds
        ' the grid by name among the form's controls, and before the Add it would not find the new
        ' grid.
        tlp_resumen = crear_tlp_resumen_ot_horas()
        tlp_ot.Controls.Add(tlp_resumen, 6, 0)
        tlp_ot.SetColumnSpan(tlp_resumen, 4)
        tlp_ot.SetRowSpan(tlp_resumen, 5)

    End Sub


    ''' <summary>
    ''' Assigns the one selected ot to every selected hours row. Exactly one ot row must be selected
    ''' and its id is read from the first cell; each selected hours entry becomes one update keyed
    ''' by id_parte_datos and stamped with the user and the current time.
    ''' </summary>
    Private Sub casar_horas()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)


        'Obtenemos el datagrid ot y lo guardamosen un datatable
        Dim dtg_ot As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_ot" Then
                dtg_ot = ctrl
                Exit For
            End If
        Next
        Dim dtg_horas As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_horas" Then
                dtg_horas = ctrl
                Exit For
            End If
        Next
        Dim id_ot As Integer = -1
        ' Zero or several selected ot rows stop the operation with a message before anything is
        ' written.
        If dtg_ot.SelectedRows.Count = 1 Then
            For Each row In dtg_ot.SelectedRows
                ' Cells(0) is read as the ot id, so the ot query must return the id as its first
                ' column.
                id_ot = dtg_ot.Rows(row.index).Cells(0).Value
            Next
        Else
            MsgBox("Solo puede seleccionar una ot para el proceso de modificacion de horas.Proceso cancelado")
            Exit Sub
        End If

        Dim parte_horas_datos As New List(Of String)
        If dtg_horas.SelectedRows.Count > 0 Then
            For Each row In dtg_horas.SelectedRows
                parte_horas_datos.Add(dtg_horas.Rows(row.index).Cells("id_parte_datos").Value)
            Next
        End If

        ' ahora hacemos aquí el update
        Dim update_multiple As New List(Of Hashtable)

        ' Example: selected hours rows 10, 11 and 12 with ot 7 give three hashtables, each setting
        ' id_ot 7 on its own row.
        For Each parte In parte_horas_datos
            Dim hs_partes As New Hashtable From {
                            {"id_parte_datos", parte},
                            {"id_ot", id_ot},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
            update_multiple.Add(hs_partes)
        Next

        ' When no hours rows are selected nothing is sent, and the user is told so.
        If update_multiple.Count <> 0 Then
            funciones.update_insert_select_multiple_tabla(update_multiple, "DodoM_partes_horas_datos", "id_parte_datos")
            MsgBox("Se ha modificado la horas en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If
    End Sub

    ''' <summary>
    ''' Copies each selected ot row's inicio_trab and fin_trab into DodoM_ots_fechas. An ot that
    ''' already has a non-deleted date row gets that row updated by id_ot_fecha; an ot without one
    ''' gets a new row.
    ''' </summary>
    Private Sub casar_inicio_fin_ot()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim dtg_ot As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_ot" Then
                dtg_ot = ctrl
                Exit For
            End If
        Next

        Dim lista_datos_ot As New List(Of Hashtable)
        Dim lista_id_ot As New List(Of String)

        If dtg_ot.SelectedRows.Count > 0 Then
            For Each row In dtg_ot.SelectedRows
                ' The ids are joined into one comma-separated IN list so a single query covers
                ' them all; ids 5 and 8 become IN (5,8).
                lista_id_ot.Add(dtg_ot.Rows(row.index).Cells("id_ot").Value)
                Dim hs_ot As New Hashtable From {
                        {"id_ot", dtg_ot.Rows(row.index).Cells("id_ot").Value},
                        {"f_inicio", dtg_ot.Rows(row.index).Cells("inicio_trab").Value},
                        {"f_fin", dtg_ot.Rows(row.index).Cells("fin_trab").Value}
                        }
                lista_datos_ot.Add(hs_ot)
            Next
        End If

        'Obtenemos los datatable de ot y ot_fechas
        Dim dt_ot_fechas As New DataTable
        ' Only rows with a null f_eliminar count as existing, so an ot whose date row was deleted
        ' gets a new row inserted.
        dt_ot_fechas = funciones.Consulta_datatable("SELECT id_ot_fecha, id_ot FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot IN (" & String.Join(",", lista_id_ot) & ")")
        Dim count As Integer = dt_ot_fechas.Rows.Count
        'Declaramos los array list que se actuaizaran y crearan
        Dim update_multiple As New List(Of Hashtable)
        Dim Insert_multiple As New List(Of Hashtable)

        For Each hastable As Hashtable In lista_datos_ot
            Dim dato_en_ots_fechas As New Hashtable
            'Primer paso vamos a recuperar los datos
            Dim id_ot As String = ""
            Dim f_inicio As String = ""
            Dim f_fin As String = ""
            Dim id_ot_fechas As String = ""

            ' Iterate through the DictionaryEntry objects
            For Each entry As DictionaryEntry In hastable
                If entry.Key = "id_ot" Then
                    If Not IsDBNull(entry.Value) Then id_ot = entry.Value
                ElseIf entry.Key = "f_inicio" Then
                    If Not IsDBNull(entry.Value) Then f_inicio = entry.Value
                ElseIf entry.Key = "f_fin" Then
                    If Not IsDBNull(entry.Value) Then f_fin = entry.Value
                End If
            Next

            'Ahora verificamos si hay registro en la tabla
            Dim hay_registro As Boolean = False

            ' The loop does not stop at the first match, so when one ot has several date rows the
            ' last one in the query result is the one updated.
            For Each row In dt_ot_fechas.Rows
                If id_ot = row("id_ot") Then
                    hay_registro = True
                    id_ot_fechas = row("id_ot_fecha")
                End If
            Next

            'Si hay registro creamos el hastable para actualizar
            If hay_registro = True Then
                Dim hs_ot_fechas As New Hashtable From {
                                {"id_ot_fecha", id_ot_fechas},
                                {"f_inicio", If(f_inicio = "", f_inicio, CDate(f_inicio).ToString("yyyy-MM-dd"))},
                                {"f_fin", If(f_fin = "", f_fin, CDate(f_fin).ToString("yyyy-MM-dd"))},
                                {"e_crear", _auth_id},
                                {"f_crear", Now}
                            }
                update_multiple.Add(hs_ot_fechas)
            Else
                Dim hs_ot_fechas As New Hashtable From {
                                {"id_ot", id_ot},
                                {"f_inicio", f_inicio},
                                {"f_fin", f_fin},
                                {"e_crear", _auth_id},
                                {"f_crear", Now}
                            }
                Insert_multiple.Add(hs_ot_fechas)
            End If

        Next
        ' Updates and inserts go out as two separate batches, and each is skipped when its list is
        ' empty.
        If update_multiple.Count <> 0 Then funciones.update_insert_select_multiple_tabla(update_multiple, "DodoM_ots_fechas", "id_ot_fecha")
        If Insert_multiple.Count <> 0 Then funciones.insert_multiple_tabla(Insert_multiple, "DodoM_ots_fechas")


    End Sub

    ''' <summary>
    ''' Repeats the selection checks of casar_horas and writes the same id_ot update to
    ''' DodoM_partes_horas_datos.
    ''' </summary>
    Private Sub casar_horas_personal_relleno()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)


        'Obtenemos el datagrid ot y lo guardamosen un datatable
        Dim dtg_ot As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_ot" Then
                dtg_ot = ctrl
                Exit For
            End If
        Next
        Dim dtg_horas As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_horas" Then
                dtg_horas = ctrl
                Exit For
            End If
        Next
        Dim id_ot As Integer = -1
        If dtg_ot.SelectedRows.Count = 1 Then
            For Each row In dtg_ot.SelectedRows
                id_ot = dtg_ot.Rows(row.index).Cells(0).Value
            Next
        Else
            MsgBox("Solo puede seleccionar una ot para el proceso de modificacion de horas.Proceso cancelado")
            Exit Sub
        End If

        funciones.Consulta_string("", "")


        Dim parte_horas_datos As New List(Of String)
        If dtg_horas.SelectedRows.Count > 0 Then
            For Each row In dtg_horas.SelectedRows
                parte_horas_datos.Add(dtg_horas.Rows(row.index).Cells("id_parte_datos").Value)
            Next
        End If


        ' ahora hacemos aquí el update
        Dim update_multiple As New List(Of Hashtable)

        For Each parte In parte_horas_datos
            Dim hs_partes As New Hashtable From {
                            {"id_parte_datos", parte},
                            {"id_ot", id_ot},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
            update_multiple.Add(hs_partes)
        Next

        If update_multiple.Count <> 0 Then
            funciones.update_insert_select_multiple_tabla(update_multiple, "DodoM_partes_horas_datos", "id_parte_datos")
            MsgBox("Se ha modificado la horas en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If
    End Sub

    ''' <summary>
    ''' Reloads only the hours grid, for the ot typed in tb_ot. funciones.id_dato turns the text
    ''' into an id, and the hours query runs with a fixed early date.
    ''' </summary>
    Private Sub rellenar_grid_con_ot_filtrada()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'Recuperamos de la sección horas la tb_ot
        Dim tb_ot As New TextBox
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(Me.gb_horas)
            If ctrl.Name = "tb_ot" Then
                tb_ot = ctrl
                Exit For
            End If
        Next

        'Esta linea es para eliminar un control repetido 
        tlp_casar_horas_ot.Controls.Remove(tlp_casar_horas_ot.GetControlFromPosition(10, 3))

        Dim fecha As String = "2000-01-01"

        Dim id_ot As String = funciones.id_dato(tb_ot.Text)

        If id_ot <> "" Then
            Dim dtg_horas As New DataGridView
            dtg_horas = crear_dtg_horas(fecha, id_ot)
            Me.tlp_casar_horas_ot.Controls.Add(dtg_horas, 10, 3)
            Me.tlp_casar_horas_ot.SetColumnSpan(dtg_horas, 10)
            ' This grid spans 10 rows, where cruzar_ot_horas uses 12.
            Me.tlp_casar_horas_ot.SetRowSpan(dtg_horas, 10)
        End If

    End Sub
    ''' <summary>
    ''' Replaces the hours grid with the rows from consulta_ot_eliminadas_con_horas. It keeps the
    ''' dtg_horas name, so casar_horas, dividir_horas and the other handlers act on these rows.
    ''' </summary>
    Private Sub filtrar_ot_eliminadas_con_horas()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)


        'Esta linea es para eliminar un control repetido 
        tlp_casar_horas_ot.Controls.Remove(tlp_casar_horas_ot.GetControlFromPosition(10, 3))


        Dim dtg_horas As New DataGridView
        dtg_horas = crear_dtg_horas_de_ot_eliminadas()
        Me.tlp_casar_horas_ot.Controls.Add(dtg_horas, 10, 3)
        Me.tlp_casar_horas_ot.SetColumnSpan(dtg_horas, 10)
        Me.tlp_casar_horas_ot.SetRowSpan(dtg_horas, 10)

    End Sub

    ''' <summary>
    ''' Runs the ot query for the date and price, then resets the three ot filter tables:
    ''' dt_original gets an independent copy, while dt_copy and dt_filtrar both refer to the table
    ''' that is bound to the grid named dtg_ot.
    ''' </summary>
    Public Function crear_dtg_ot(fecha As String, precio_hora As String) As DataGridView
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        'Recojemos y almacenamos los datos
        Dim dt_ot As New DataTable
        dt_ot = funciones.Consulta_datatable(consultas.consulta_casar_ot(fecha, precio_hora))
        dt_original = dt_ot.Copy
        dt_copy = dt_ot
        dt_filtrar = dt_copy
        'Enviamos los datos y el nombre del datagrid creado a la funcion de crear datagridview
        dtg = funciones.crear_datagridview(dt_ot, "dtg_ot", 5, 0)
        Return dtg

    End Function

    ''' <summary>
    ''' Builds the hours grid the same way, resetting the _hr tables. id_ot is an Integer, so the
    ''' string id from rellenar_grid_con_ot_filtrada is converted on the call.
    ''' </summary>
    Public Function crear_dtg_horas(fecha As String, id_ot As Integer) As DataGridView
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        'Recojemos y almacenamos los datos
        Dim dt_horas As New DataTable
        dt_horas = funciones.Consulta_datatable(consultas.consulta_casar_Horas(fecha, id_ot))
        dt_original_hr = dt_horas.Copy
        dt_copy_hr = dt_horas
        dt_filtrar_hr = dt_copy_hr
        'Enviamos los datos y el nombre del datagrid creado a la funcion de crear datagridview
        dtg = funciones.crear_datagridview(dt_horas, "dtg_horas", 5, 0)
        ' Only grids from this builder keep the selected-hours total current; the grid from
        ' crear_dtg_horas_de_ot_eliminadas gets no such handler.
        AddHandler dtg.SelectionChanged, AddressOf sumatorio
        Return dtg

    End Function
    ''' <summary>
    ''' Sums the hcl column over the selected rows, skipping DBNull, and shows the result with two
    ''' decimals; selected values 1.5, 2 and DBNull show 3.50, using the current culture's
    ''' separator.
    ''' </summary>
    Private Sub sumatorio(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dgv_sumatorio As New DataGridView
        dgv_sumatorio = sender
        Dim suma_hcl As Decimal = 0
        Dim tb_sumatorio As TextBox
        For Each fila As DataGridViewRow In dgv_sumatorio.SelectedRows
            If Not IsDBNull(fila.Cells("hcl").Value) Then
                suma_hcl = suma_hcl + Convert.ToDecimal(fila.Cells("hcl").Value)
            End If
        Next
        tb_sumatorio = New TextBox
        ' If no tb_horas_seleccionadas is found, the text goes to a new detached TextBox and
        ' nothing visible changes.
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(Me.gb_horas)
            If ctrl.Name = "tb_horas_seleccionadas" Then
                tb_sumatorio = ctrl
                Exit For
            End If
        Next
        tb_sumatorio.Text = suma_hcl.ToString("N2")

    End Sub

    ''' <summary>
    ''' Fills the hours grid from consulta_ot_eliminadas_con_horas and resets the _hr filter tables
    ''' exactly as crear_dtg_horas does, so text filters then search these rows.
    ''' </summary>
    Public Function crear_dtg_horas_de_ot_eliminadas() As DataGridView
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        'Recojemos y almacenamos los datos
        Dim dt_horas As New DataTable
        dt_horas = funciones.Consulta_datatable(consultas.consulta_ot_eliminadas_con_horas())
        dt_original_hr = dt_horas.Copy
        dt_copy_hr = dt_horas
        dt_filtrar_hr = dt_copy_hr
        'Enviamos los datos y el nombre del datagrid creado a la funcion de crear datagridview
        dtg = funciones.crear_datagridview(dt_horas, "dtg_horas", 5, 0)
        Return dtg
    End Function

    ''' <summary>
    ''' Builds a dtg_horas grid without resetting the _hr filter tables and without attaching
    ''' sumatorio, so text filters keep working on the hours data loaded before.
    ''' </summary>
    Public Function crear_dtg_horas_personal_relleno(fecha As String) As DataGridView
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        'Recojemos y almacenamos los datos
        Dim dt_horas As New DataTable
        dt_horas = funciones.Consulta_datatable(consultas.consulta_casar_Horas_personal_relleno(fecha))
        'Enviamos los datos y el nombre del datagrid creado a la funcion de crear datagridview
        dtg = funciones.crear_datagridview(dt_horas, "dtg_horas", 5, 0)
        Return dtg

    End Function

    ''' <summary>
    ''' Builds a group box holding a search text box and a magnifier button, both named after campo.
    ''' The grid's Name goes to crear_groupbox_generico because tb_buscar_reservas_por_texto matches
    ''' the box's Tag against grid names. The text box carries tag (ot or horas) and the button
    ''' carries gtype, the column type name that GetFiltroDatagrid matches.
    ''' </summary>
    Public Function crear_gb_filtro(campo As String, texto As String, gtype As String,
          tag As String, dtg As DataGridView) As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_generico As New GroupBox
        gb_generico = funciones.crear_groupbox_generico("gb_" & campo, texto, dtg.Name)
        'Creamos una funcion para crear las etiquetas de texto asociadas a los datasets de filtrado
        Dim tb_relleno As New TextBox
        Dim bt_relleno As New Button
        'Creamos el tablelayoutpanel donde irán los controles

        Dim tlp_relleno As New TableLayoutPanel
        'Creamos los controles
        tlp_relleno.Location = New Point(1, 1)
        tlp_relleno.Name = "tlp"
        tlp_relleno.ColumnCount = 2
        tlp_relleno.RowCount = 1

        tlp_relleno.AutoSize = True
        tlp_relleno.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp_relleno.RowCount - 1
            tlp_relleno.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_relleno.RowCount))
        Next

        For j As Integer = 0 To tlp_relleno.ColumnCount - 1
            If j = 0 Then
                ' 0.8 and 0.2 act as relative weights, giving the text box 80% of the width and
                ' the button 20%.
                tlp_relleno.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.8))
            Else
                tlp_relleno.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.2))
            End If
        Next
        tlp_relleno.Dock = DockStyle.Fill


        ' The text box Name must equal a grid column name, because GetFiltroDatagrid only builds
        ' conditions for the column with that exact name.
        tb_relleno = funciones.crear_cuadro_herramienta(2, campo, "", tag, 1)
        bt_relleno = funciones.crear_cuadro_herramienta(5, campo, "", gtype, 1)
        'Gif boton busqueda
        Dim gimg = "lupa"
        bt_relleno.BackgroundImage = My.Resources.ResourceManager.GetObject(gimg)
        bt_relleno.BackgroundImageLayout = ImageLayout.Zoom
        bt_relleno.TextImageRelation = TextImageRelation.ImageAboveText
        'Evento lupa
        AddHandler bt_relleno.Click, AddressOf tb_buscar_reservas_por_texto

        'Cargamos el tablelayoutpanel
        tlp_relleno.Controls.Add(tb_relleno, 0, 0)
        tlp_relleno.Controls.Add(bt_relleno, 1, 0)

        gb_generico.Controls.Add(tlp_relleno)

        Return gb_generico

    End Function
    ''' <summary>
    ''' Runs a text search for the clicked magnifier. It climbs to the button's group box, takes the
    ''' text box inside it, finds the grid whose Name equals the box's Tag, and rebinds that grid to
    ''' the filtered table through a new BindingSource.
    ''' </summary>
    Private Sub tb_buscar_reservas_por_texto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_filtro = New Button
        bt_filtro = sender
        'Recuperamos el groupbox para saber si es horas o tareas
        Try
            'Leemos el gb padre donde esta la caja de texto
            Dim gb As New GroupBox
            gb = funciones.gb_padre(bt_filtro)
            Dim tb_filtrar As New TextBox
            ' Without Exit For the last text box found is kept; each filter box built by
            ' crear_gb_filtro holds one.
            For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(gb)
                tb_filtrar = ctrl
            Next
            Dim dtg As New DataGridView
            For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
                If ctrl.Name = gb.Tag Then
                    dtg = ctrl
                    Exit For
                End If
            Next
            Dim dt_filtro_texto As New DataTable
            ' The button's Tag is the column type name set by crear_gb_filtro, System.String for
            ' every box built in cruzar_ot_horas.
            dt_filtro_texto = GetFiltroDatagrid(tb_filtrar, bt_filtro.Tag)
            Dim bs As New BindingSource
            bs.DataSource = dt_filtro_texto
            dtg.DataSource = bs

        Catch ex As Exception
            MsgBox("No se puede realizar la búsqueda por: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Builds a DataTable.Select expression from the search words, returns the matching rows and
    ''' stores them as the new dt_copy or dt_copy_hr; an empty search restores the untouched copy
    ''' instead. Each space-separated word must appear in the column named like the text box, and
    ''' the conditions for the words are joined with and.
    ''' </summary>
    Public Function GetFiltroDatagrid(tb As TextBox, gtype As String) As DataTable
        Dim dt_copy_filtro_texto As New DataTable
        If tb.Tag = "ot" Then
            dt_copy_filtro_texto = dt_copy.Copy
        ElseIf tb.Tag = "horas" Then
            dt_copy_filtro_texto = dt_copy_hr.Copy
        End If
        'Cuando se ha seleccionado una lista concreta, hay que filtrar
        Dim sections As Integer = tb.Text.ToString.Split(" ").Count
        'Limpiamos a vacio
        Dim filter_total As String = ""
        Dim filter_partial As String = ""
        Dim namecolumn As String = ""
        Dim pos As Integer = 0
        Dim rows() As DataRow
        For ii As Integer = 0 To sections - 1
            'La cadena a buscar
            Dim cadena = tb.Text.ToString.Split(" ")(ii).Replace("'", "''")
            If ii = 0 Then
                'Como es el primer filtro, creamos la primera condicion
                pos = 0
                For Each column As DataColumn In dt_copy_filtro_texto.Columns
                    namecolumn = column.ColumnName
                    'Si el filtro tiene el nombre de la columna y si el tipo coincide con el buscado se filtra
                    If tb.Name = namecolumn And column.DataType = Type.GetType(gtype) Then
                        If pos = 0 Then
                            filter_partial = namecolumn & " like '%" & cadena & "%'"
                        Else
                            filter_partial = filter_partial & " or " & namecolumn & " like '%" & cadena & "%'"
                        End If
                        pos = pos + 1
                    End If
                Next
                ' The first word opens the expression; later words are appended below with and, so
                ' every word must match.
                filter_total = "(" & filter_partial & ")"
            Else
                pos = 0
                For Each column As DataColumn In dt_copy_filtro_texto.Columns
                    namecolumn = column.ColumnName
                    'Si el filtro tiene el nombre de la columna y si el tipo coincide con el buscado se filtra
                    If tb.Name = namecolumn And column.DataType = Type.GetType(gtype) Then
                        If pos = 0 Then
                            filter_partial = namecolumn & " like '%" & cadena & "%'"
                        Else
                            filter_partial = filter_partial & " or " & namecolumn & " like '%" & cadena & "%'"
                        End If
                        pos = pos + 1
                    End If
                Next
                ' Example: text A 1 in box cod_ot gives (cod_ot like '%A%')and (cod_ot like
                ' '%1%'), which keeps only rows containing both.
                filter_total = filter_total & "and" & " (" & filter_partial & ")"
            End If
        Next

        ' Clone copies only the schema, so result starts empty and then receives the selected
        ' rows.
        Dim result As New DataTable
        If tb.Tag = "ot" Then
            result = dt_copy.Clone
        ElseIf tb.Tag = "horas" Then
            result = dt_copy_hr.Clone
        End If
        If tb.Tag = "ot" Then
            ' Rows come from dt_filtrar, the table loaded with the grid, so each search starts
            ' from the full data and not from the previous result. The sort column is namecolumn,
            ' which after the loops holds the last column's name.
            rows = dt_filtrar.Select(filter_total, namecolumn)
        ElseIf tb.Tag = "horas" Then
            rows = dt_filtrar_hr.Select(filter_total, namecolumn)
        End If


        For Each iterar As DataRow In rows
            result.ImportRow(iterar)
        Next

        Dim dt_to_return As New DataTable
        'Esto es para limpiar el filtrado 
        If tb.Tag = "ot" Then
            ' An empty box restores the full data from dt_original instead of keeping the Select
            ' result.
            If tb.Text = "" Then
                dt_copy = dt_original.Copy
            Else
                dt_copy = result.Copy
            End If
            dt_to_return = dt_copy
        ElseIf tb.Tag = "horas" Then
            If tb.Text = "" Then
                dt_copy_hr = dt_original_hr.Copy
            Else
                dt_copy_hr = result.Copy
            End If
            dt_to_return = dt_copy_hr
        End If

        Return dt_to_return

    End Function


    ''' <summary>
    ''' Builds a 5x6 summary panel of counts and hour totals from the rows of dtg_ot, placing each
    ''' ot by comparing hcl_S with objetivo_hcl.
    ''' </summary>
    Public Function crear_tlp_resumen_ot_horas() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tlp_resumen As New TableLayoutPanel
        tlp_resumen = funciones.crear_tlp(5, 6, "tlp_resumen_ot_horas", 1)
        'Cargamos los componentes del tableelayout

        Dim lb_total_ot As New Label
        Dim lb_total_ok As New Label
        Dim lb_total_pte_hr As New Label
        Dim lb_total_exceso_hr As New Label
        lb_total_ot = funciones.crear_cuadro_herramienta(4, "lb_total_asunto", "Total Ot Asunto", 1, 1)
        lb_total_ok = funciones.crear_cuadro_herramienta(4, "lb_ok", "Ot Ok", 2, 1)
        lb_total_pte_hr = funciones.crear_cuadro_herramienta(4, "lb_pte_horas", "Ot Pte. horas", 3, 1)
        lb_total_exceso_hr = funciones.crear_cuadro_herramienta(4, "lb_exceso_hcl", "Ot Exceso horas", 4, 1)

        Dim tb_total_ot As New Label
        Dim tb_total_ok As New Label
        Dim tb_total_pte_hr As New Label
        Dim tb_total_exceso_hr As New Label
        tb_total_ot = funciones.crear_cuadro_herramienta(4, "tb_total_asunto_ot", "", 5, 0)
        tb_total_ok = funciones.crear_cuadro_herramienta(4, "tb_ok_ot", "", 6, 0)
        tb_total_pte_hr = funciones.crear_cuadro_herramienta(4, "tb_pte_horas_ot", "", 7, 0)
        tb_total_exceso_hr = funciones.crear_cuadro_herramienta(4, "tb_exceso_hcl_ot", "", 8, 0)

        Dim tb_total_hr As New Label
        Dim tb_ok_hr As New Label
        Dim tb_pte_hr As New Label
        Dim tb_exceso_hr As New Label
        tb_total_hr = funciones.crear_cuadro_herramienta(4, "tb_total_asunto_horas", "", 9, 0)
        tb_ok_hr = funciones.crear_cuadro_herramienta(4, "tb_ok_horas", "", 10, 0)
        tb_pte_hr = funciones.crear_cuadro_herramienta(4, "tb_pte_horas_horas", "", 11, 0)
        tb_exceso_hr = funciones.crear_cuadro_herramienta(4, "tb_exceso_hcl_horas", "", 12, 0)

        Dim lb_total_hcl_cargarda As New Label
        Dim tb_total_hcl_cargarda As New Label
        lb_total_hcl_cargarda = funciones.crear_cuadro_herramienta(4, "lb_total_hcl_cargadas", "Total hcl", 13, 1)
        tb_total_hcl_cargarda = funciones.crear_cuadro_herramienta(4, "tb_total_hcl_cargadas", "", 14, 0)

        Dim suma_ot As Double = 0
        Dim suma_pte As Double = 0

        Dim suma_ok As Double = 0
        Dim suma_exceso As Double = 0
        Dim suma_total As Double = 0

        Dim suma_hr_ot As Double = 0
        Dim suma_hr_pte As Double = 0
        Dim suma_hr_exceso As Double = 0
        Dim suma_hr_ok As Double = 0
        Dim suma_hr_total As Double = 0

        Dim dtg_ot As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_ot" Then
                dtg_ot = ctrl
                Exit For
            End If
        Next

        ' Each row lands in exactly one of ok, pte or exceso, because the three branches cover
        ' equal, less and greater; DBNull values count as 0.
        For i As Integer = 0 To dtg_ot.RowCount - 1
            Dim valor1 As Double = IIf(IsDBNull(dtg_ot.Item("hcl_S", i).Value), 0, dtg_ot.Item("hcl_S", i).Value)
            Dim valor2 As Double = IIf(IsDBNull(dtg_ot.Item("objetivo_hcl", i).Value), 0, dtg_ot.Item("objetivo_hcl", i).Value)

            If valor1 = valor2 Then
                suma_ot = suma_ot + 1
                ' The per-group hour sums add the target objetivo_hcl, while suma_hr_total adds
                ' hcl_S. Example: hcl_S 3 with objetivo_hcl 5 adds 1 to suma_ot and suma_pte, 5 to
                ' suma_hr_ot and suma_hr_pte, and 3 to suma_hr_total.
                suma_hr_ot = suma_hr_ot + valor2
                suma_ok = suma_ok + 1
                suma_hr_ok = suma_hr_ok + valor2
                suma_hr_total = suma_hr_total + valor1
            ElseIf valor1 < valor2 Then
                suma_ot = suma_ot + 1
                suma_hr_ot = suma_hr_ot + valor2
                suma_pte = suma_pte + 1
                suma_hr_pte = suma_hr_pte + valor2
                suma_hr_total = suma_hr_total + valor1
            ElseIf valor1 > valor2 Then
                suma_ot = suma_ot + 1
                suma_hr_ot = suma_hr_ot + valor2
                suma_exceso = suma_exceso + 1
                suma_hr_exceso = suma_hr_exceso + valor2
                suma_hr_total = suma_hr_total + valor1
            End If

        Next
        'Pasamos los resultados a los cuadros de texto
        tb_total_ot.Text = suma_ot
        tb_total_ok.Text = suma_ok
        tb_total_pte_hr.Text = suma_pte
        tb_total_exceso_hr.Text = suma_exceso

        tb_total_hr.Text = suma_hr_ot
        tb_ok_hr.Text = suma_hr_ok
        tb_pte_hr.Text = suma_hr_pte
        tb_exceso_hr.Text = suma_hr_exceso
        tb_total_hcl_cargarda.Text = suma_hr_total


        'Cargamos los componentes en el tableLayoutpanel
        tlp_resumen.Controls.Add(lb_total_ot, 0, 1)
        tlp_resumen.SetColumnSpan(lb_total_ot, 2)
        tlp_resumen.Controls.Add(lb_total_ok, 0, 2)
        tlp_resumen.SetColumnSpan(lb_total_ok, 2)
        tlp_resumen.Controls.Add(lb_total_pte_hr, 0, 3)
        tlp_resumen.SetColumnSpan(lb_total_pte_hr, 2)
        tlp_resumen.Controls.Add(lb_total_exceso_hr, 0, 4)
        tlp_resumen.SetColumnSpan(lb_total_exceso_hr, 2)

        tlp_resumen.Controls.Add(tb_total_ot, 2, 1)
        tlp_resumen.Controls.Add(tb_total_ok, 2, 2)
        tlp_resumen.Controls.Add(tb_total_pte_hr, 2, 3)
        tlp_resumen.Controls.Add(tb_total_exceso_hr, 2, 4)

        tlp_resumen.Controls.Add(tb_total_hr, 3, 1)
        tlp_resumen.Controls.Add(tb_ok_hr, 3, 2)
        tlp_resumen.Controls.Add(tb_pte_hr, 3, 3)
        tlp_resumen.Controls.Add(tb_exceso_hr, 3, 4)
        tlp_resumen.Controls.Add(lb_total_hcl_cargarda, 4, 3)
        tlp_resumen.Controls.Add(tb_total_hcl_cargarda, 4, 4)

        Return tlp_resumen

    End Function
    ''' <summary>
    ''' Builds the ot search panel: a text box tb_ot above a hidden list box lbx_ot, wired to
    ''' handlers of an Empleado instance that receives the asunto's ot list.
    ''' </summary>
    Public Function cargar_tlp_ot() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'Creamos TableLayoutPanel
        Dim tlp As New TableLayoutPanel
        tlp.Location = New Point(1, 1)
        tlp.Name = "tlp_filtro_ot"
        tlp.ColumnCount = 1
        tlp.RowCount = 2
        tlp.AutoSize = True
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp.RowCount - 1
            If i = 0 Then
                ' Row 0 is fixed at 30 pixels for the text box, and row 1 takes the rest of the
                ' space for the list.
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp.RowCount))
            End If

        Next
        For j As Integer = 0 To tlp.ColumnCount - 1
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next
        tlp.Dock = DockStyle.Fill

        'Creamos los controles
        Dim tb_Ot As New TextBox
        Dim lbx_Ot As New ListBox
        tb_Ot = funciones.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
        lbx_Ot = funciones.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1)
        lbx_Ot.Visible = False
        'Traemos los datos de las ot del asunto
        Dim l_datos As New List(Of String)
        ' Each entry pairs id_ot with cod_ot-indice, for the non-deleted ots of the current
        ' asunto; rellenar_grid_con_ot_filtrada later turns the chosen text back into an id with
        ' funciones.id_dato.
        Dim str_datos As String = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod " &
                                  "FROM DodoM_ots " &
                                  "WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        l_datos = funciones.consulta_lista_string(str_datos)
        Dim clase_generica As New Empleado(_auth_id, l_datos, Now())

        AddHandler tb_Ot.TextChanged, AddressOf clase_generica.tb_TextChanged
        AddHandler tb_Ot.Click, AddressOf clase_generica.input_Click
        AddHandler lbx_Ot.KeyUp, AddressOf clase_generica.lista_autocomplete_KeyUp

        'Cargamos los controles en los layout
        tlp.Controls.Add(tb_Ot, 0, 0)
        tlp.Controls.Add(lbx_Ot, 0, 1)

        Return tlp

    End Function
    ''' <summary>
    ''' Builds four buttons with the texts 1 to 4 that all call dividir_horas; the button text is
    ''' the divisor that dividir_horas reads.
    ''' </summary>
    Public Function crear_gb_dividir_horas() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_dividir_hr As New GroupBox
        gb_dividir_hr = funciones.crear_groupbox_generico("gb_dividir_horas", "Dividir Horas", "")

        ' Creamos los controles

        Dim bt_1_hr As New Button
        Dim bt_2_hr As New Button
        Dim bt_3_hr As New Button
        Dim bt_4_hr As New Button

        'Creamos el tablelayoutpanel donde irán los controles
        Dim tlp_dividir_horas As New TableLayoutPanel
        tlp_dividir_horas.Location = New Point(1, 1)
        tlp_dividir_horas.Name = "tlp_dividir_horas"
        tlp_dividir_horas.ColumnCount = 4
        tlp_dividir_horas.RowCount = 1
        tlp_dividir_horas.AutoSize = True
        tlp_dividir_horas.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp_dividir_horas.RowCount - 1
            tlp_dividir_horas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_dividir_horas.RowCount))
        Next
        For j As Integer = 0 To tlp_dividir_horas.ColumnCount - 1
            tlp_dividir_horas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_dividir_horas.ColumnCount))
        Next

        tlp_dividir_horas.Dock = DockStyle.Fill

        'Ponemos los controles
        bt_1_hr = funciones.crear_cuadro_herramienta(5, "btt1", "1", "Divide la linea seleccionada en grupos de 1 Hcl y el resto entero resultante", 1)
        AddHandler bt_1_hr.Click, AddressOf dividir_horas
        bt_2_hr = funciones.crear_cuadro_herramienta(5, "btt2", "2", "Divide la linea seleccionada en grupos de 2 Hcl y el resto entero resultante", 1)
        AddHandler bt_2_hr.Click, AddressOf dividir_horas
        bt_3_hr = funciones.crear_cuadro_herramienta(5, "btt3", "3", "Divide la linea seleccionada en grupos de 3 Hcl y el resto entero resultante", 1)
        AddHandler bt_3_hr.Click, AddressOf dividir_horas
        bt_4_hr = funciones.crear_cuadro_herramienta(5, "btt4", "4", "Divide la linea seleccionada en grupos de 4 Hcl y el resto entero resultante", 1)
        AddHandler bt_4_hr.Click, AddressOf dividir_horas

        ' Agregar el primer control al columna (0, 0)
        tlp_dividir_horas.Controls.Add(bt_1_hr, 0, 0)
        ' Agregamos el segundo control al columna (1, 0)
        tlp_dividir_horas.Controls.Add(bt_2_hr, 1, 0)
        ' Agregamos el tercer control al columna (2, 0)
        tlp_dividir_horas.Controls.Add(bt_3_hr, 2, 0)
        ' Agregamos el cuarto control al columna (3, 0)
        tlp_dividir_horas.Controls.Add(bt_4_hr, 3, 0)

        gb_dividir_hr.Controls.Add(tlp_dividir_horas)
        Return gb_dividir_hr

    End Function

    ''' <summary>
    ''' Splits one selected hours entry into blocks of divisor hcl. The original row is updated to
    ''' hold the remainder, or one full block when the split is exact, and keeps its hr; every other
    ''' block is inserted as a new row with hr 0.
    ''' </summary>
    Private Sub dividir_horas(sender As Object, e As EventArgs)
        'Declarar Variables
        Dim id_dato As Integer
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim bt_boton As New Button
        bt_boton = sender

        Dim dtg_horas As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_horas" Then
                dtg_horas = ctrl
                Exit For
            End If
        Next

        ' Int of the button text gives the divisor; the four buttons wired to this handler carry 1
        ' to 4, so it is never 0.
        Dim divisor As Integer = Int(bt_boton.Text)
        ' resto_1 starts at divisor, so an exact split updates the original row to one full block.
        Dim resto_1 As Decimal = divisor


        Dim hcl As Decimal = 0
        Dim hr As Decimal = 0

        ' horas is recomputed from the selected row's hcl below; this first value is always 0.
        Dim horas As Integer = Convert.ToInt32(Int(hcl))

        'Aqui se maneja las variables para actualizar o insertar UPDATE
        Dim Update_multiple As New List(Of Hashtable)
        'Aqui se maneja las variables para insertar datos.INSERT
        Dim Insert_multiple As New List(Of Hashtable)

        ' With zero or several selected rows, nothing happens and no message is shown.
        If dtg_horas.SelectedRows.Count = 1 Then
            For Each row In dtg_horas.SelectedRows
                hcl = dtg_horas.Rows(row.index).Cells("hcl").Value
                hr = dtg_horas.Rows(row.index).Cells("hr").Value
                id_dato = dtg_horas.Rows(row.index).Cells("id_parte_datos").Value
                horas = Convert.ToInt32(Int(hcl))
            Next

            ' A zero hcl is left alone, and nothing is written.
            If hcl = 0 Then
                Exit Sub
            End If

            Dim contador_horas As Integer = 0

            'Esto es para añadir dos casos extremos. Que sea entero: 6/2=3exacto No resto. Que haya resto: 5/2: 2 enteros y sobra un 1 
            Dim resto As Decimal = hcl Mod divisor

            ' Example hcl 5, divisor 2: horas 5, resto 1, contador 2; then resto_1 = 5 - 4 = 1 and
            ' contador 3, giving an update to 1 and two inserts of 2. With hcl 6: resto 0 and
            ' contador 3, giving an update to 2 and two inserts of 2. With hcl 4.5: resto 0.5,
            ' resto_1 0.5 and contador 3, so 0.5 + 2 + 2 keeps the total.
            contador_horas = Int(horas / divisor)
            If Not resto = 0 Then
                resto_1 = hcl - (contador_horas * divisor)
                contador_horas = contador_horas + 1
            End If

            'Entramos para hacer las modificaciones y casarlas con los update
            For k As Integer = 0 To contador_horas - 1
                ' k = 0 stands for the existing row; each later k produces one new row.
                If k = 0 Then

                    'Creamos los hastable para añadirlos al array_list y posteriormente 
                    'Introduzmos los datos usando los arraylist en la bbdd
                    Dim update_item As New Hashtable From {
                                {"id_parte_datos", id_dato},
                                {"hr", hr},
                                {"hcl", resto_1}
                            }
                    'Creamos el arraylist y añadimos los hastable con los datos
                    'antes de añadir despues se hace todo con un for
                    Update_multiple.Add(update_item)
                Else
                    'Creamos los hastable para añadirlos al array_list y posteriormente 
                    'Introduzmos los datos usando los arraylist en la bbdd
                    Dim insert_item As New Hashtable From {
                                {"id_parte_datos", id_dato},
                            {"hr", "0"},
                                {"hcl", divisor}
                            }
                    'Creamos el arraylist y añadimos los hastable con los datos
                    'antes de añadir despues se hace todo con un for
                    Insert_multiple.Add(insert_item)

                End If
            Next
            If Update_multiple.Count <> 0 Then
                'Actualizamos tabla de partes
                Dim dt_out As New DataTable
                funciones.update_multiple_tabla(Update_multiple, "DodoM_partes_horas_datos", "id_parte_datos", dt_out)
            End If
            ' Inserts run after the update, so the original row already holds its reduced hcl when
            ' the new blocks are added.
            If Insert_multiple.Count <> 0 Then
                funciones.insert_select_multiple_tabla(Insert_multiple, "DodoM_partes_horas_datos", "id_parte_datos", id_dato)
            End If
            MsgBox("Proceso concluido")
        End If

    End Sub

    ''' <summary>
    ''' Builds a group box with one button that calls recuperar_empleado_en_parte_cliente.
    ''' </summary>
    Public Function crear_gb_recuperar_empleado_en_parte_cliente() As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_recuperar_empleado As New GroupBox
        gb_recuperar_empleado = funciones.crear_groupbox_generico("gb_recuperar_empleado_en_parte_cliente", "Partes Subidos", "Vuelve a poner a los empleados en disposicion para ser incluidos en el parte del cliente")

        ' Creamos los controles
        Dim bt_1_hr As New Button

        'Creamos el tablelayoutpanel donde irán los controles
        Dim tlp_recuperar_empleado As New TableLayoutPanel
        tlp_recuperar_empleado.Location = New Point(1, 1)
        tlp_recuperar_empleado.Name = "tlp_recuperar_empleado"
        tlp_recuperar_empleado.ColumnCount = 1
        tlp_recuperar_empleado.RowCount = 1
        tlp_recuperar_empleado.AutoSize = True
        tlp_recuperar_empleado.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To tlp_recuperar_empleado.RowCount - 1
            tlp_recuperar_empleado.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_recuperar_empleado.RowCount))
        Next
        For j As Integer = 0 To tlp_recuperar_empleado.ColumnCount - 1
            tlp_recuperar_empleado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_recuperar_empleado.ColumnCount))
        Next

        tlp_recuperar_empleado.Dock = DockStyle.Fill

        'Ponemos los controles
        bt_1_hr = funciones.crear_cuadro_herramienta(5, "btt1", "Desmarcar Empleados", "Vuelve a poner a los empleados en disposicion para ser incluidos en el parte del cliente", 1)
        AddHandler bt_1_hr.Click, AddressOf recuperar_empleado_en_parte_cliente

        ' Agregar el primer control al columna (0, 0)
        tlp_recuperar_empleado.Controls.Add(bt_1_hr, 0, 0)
        gb_recuperar_empleado.Controls.Add(tlp_recuperar_empleado)
        Return gb_recuperar_empleado

    End Function

    ''' <summary>
    ''' Sets entregado_cliente to 0 on every selected hours row in one batch update keyed by
    ''' id_parte_datos; with no selection nothing is written and no message appears.
    ''' </summary>
    Private Sub recuperar_empleado_en_parte_cliente(sender As Object, e As EventArgs)
        'Declarar Variables
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_boton As New Button
        bt_boton = sender

        ' Recuperamos el control dtg_horas
        Dim dtg_horas As New DataGridView
        For Each ctrl As Control In funciones.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_horas" Then
                dtg_horas = ctrl
                Exit For
            End If
        Next

        Dim id_dato As Integer
        'Aqui se maneja las variables para actualizar o insertar UPDATE
        Dim Update_multiple As New List(Of Hashtable)
        Dim l_parte_horas_datos As New List(Of String)

        'Creamos un array con los id de parte_horas_datos para desmarcarlos
        ' Ahora hay que volver a poner en disposición al empleado para sacar el parte del cliente
        If dtg_horas.SelectedRows.Count > 0 Then
            For Each row In dtg_horas.SelectedRows
                l_parte_horas_datos.Add(dtg_horas.Rows(row.index).Cells("id_parte_datos").Value)
            Next

            'Cargamos los hashatble en el array
            For i As Integer = 0 To l_parte_horas_datos.Count - 1
                ' The id read from the grid is stored as an Integer before it goes into the update
                ' hashtable.
                id_dato = l_parte_horas_datos(i)
                Dim update_item As New Hashtable From {
                            {"id_parte_datos", id_dato},
                            {"entregado_cliente", "0"}
                        }
                'Creamos el arraylist y añadimos los hastable con los datos
                'antes de añadir despues se hace todo con un for
                Update_multiple.Add(update_item)
            Next
            'Hacemos el update
            If Update_multiple.Count <> 0 Then
                'Actualizamos tabla de partes
                Dim dt_out As New DataTable
                funciones.update_multiple_tabla(Update_multiple, "DodoM_partes_horas_datos", "id_parte_datos", dt_out)
            End If
            'Actualizamos el partes_horas_datos
            MsgBox("Proceso concluido")
        End If

    End Sub


End Class
