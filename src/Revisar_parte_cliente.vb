' Lets a user review the client hours of one asunto and turn them into client daily report
' workbooks. Load builds the option controls, and the load button calls crear_vista_datos_fecha,
' which fills the grid from crear_dgv_datos_parte and then builds the summary panel from
' crear_tlp_resumen_datos_parte by reading that grid back. generar_parte_cliente runs one set of
' queries per client supervisor, writes one workbook per supervisor into a contract, month and
' date folder tree, and, only if all of them succeed, sets entregado_cliente to '1' on the detail
' rows it collected. recuperar_empleado_en_parte_cliente sets '0' again on the rows selected in
' the grid. Controls created at run time are found again by Name through
' Funciones.ObtenerControles, so the names given when a control is created must match the names
' later lookups search for.
Imports DocumentFormat.OpenXml.Drawing.ChartDrawing
Imports System.Drawing
Imports System.IO

Public Class Revisar_parte_cliente


    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Folder path ending in a backslash, as returned by Crear_directorio; Load sets it to the
    ''' local folder and generar_parte_cliente resets it to the date folder before each workbook.
    ''' </summary>
    Public _ruta As String = ""
    ''' <summary>
    ''' Load declares a local variable with this same name, so the caption text it reads is not
    ''' stored in this field.
    ''' </summary>
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0

    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' GetFiltroDatagrid replaces dt_copy with a copy of this table when the filter text box is
    ''' empty.
    ''' </summary>
    Public dt_original As New DataTable
    Public dt_filtrar As New DataTable
    ''' <summary>
    ''' crear_dgv_datos_parte assigns the grid's own DataTable to dt_copy and dt_filtrar, so both
    ''' refer to the rows the grid shows, not to copies of them.
    ''' </summary>
    Public dt_copy As New DataTable

    ''' <summary>
    ''' Builds the option row once when the form opens. The names passed to crear_cuadro_herramienta
    ''' here, such as dtp_fecha_parte, ck_ver_asunto_completo, ck_improductivos and
    ''' ck_mi_directorio, are what the other methods search for, so changing a name here breaks
    ''' those lookups.
    ''' </summary>
    Private Sub Revisar_parte_cliente_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        'MODIFICAR TITULO
        Dim texto_asunto As String = f.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        ' Adds the asunto name, read from asuntos by its id, to the end of the form caption.
        Me.Text = Me.Text & " " & texto_asunto


        'GROUPBOX DE DATOS DEL FORMULARIO
        Dim gb_datos_parte_cliente As GroupBox = New GroupBox()
        ' This groupbox is not added to the form here; crear_vista_datos_fecha creates and places
        ' its own groupbox with the same name.
        gb_datos_parte_cliente = f.crear_groupbox_generico("gb_datos_parte", "Datos del parte diario del Cliente", "")

        'GROUPBOX CON LA OPCION PARA DESBLOQUEAR A LOS EMPLEADOS
        Dim gb_desbloquear_empleado As GroupBox = New GroupBox()
        gb_desbloquear_empleado = crear_gb_recuperar_empleado_en_parte_cliente()

        'label que lleva el nombre de fecha
        Dim lb_fecha As Label = New Label()
        ' The first argument of crear_cuadro_herramienta selects the kind of control. In this
        ' file, 2 is assigned to a TextBox, 3 to a DateTimePicker, 4 to a Label, 5 to a Button and
        ' 6 to a CheckBox.
        lb_fecha = f.crear_cuadro_herramienta(4, "lb_fecha", "Fecha", "", 1)

        'Dateimepicker donde elegir la fecha que quieres ver
        Dim dtp_fecha_parte As DateTimePicker = New DateTimePicker()
        dtp_fecha_parte = f.crear_cuadro_herramienta(3, "dtp_fecha_parte", "", "", 1)
        ' igualar_fechas copies every change of this picker into the designer picker dtp_fecha,
        ' which generar_parte_cliente reads, so the day under review and the day generated stay
        ' the same.
        AddHandler dtp_fecha_parte.ValueChanged, AddressOf igualar_fechas

        'boton que al pulsarlo te genera la consulta para ver el parte
        Dim ruta As String
        Dim bt_datos_fecha As Button = New Button()
        bt_datos_fecha = f.crear_cuadro_herramienta(5, "bt_datos_fecha", "", "Detalle de todas las horas a subir al cliente por dia seleccionado", 1)
        ruta = "checkverde"
        ' ResourceManager.GetObject looks up the image by resource name and returns Nothing when
        ' there is no resource with that name, which leaves the button without an image.
        bt_datos_fecha.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta)
        bt_datos_fecha.BackgroundImageLayout = ImageLayout.Zoom
        bt_datos_fecha.TextImageRelation = TextImageRelation.ImageAboveText

        ' The lambda is needed because crear_vista_datos_fecha has no sender and e parameters to
        ' match the Click event.
        AddHandler bt_datos_fecha.Click, Sub()
                                             crear_vista_datos_fecha()
                                         End Sub


        ' A single ToolTip object holds the hover texts for all three checkboxes.
        Dim tt As New ToolTip()
        Dim ck_ver_asunto_completo As CheckBox = New CheckBox
        ck_ver_asunto_completo = f.crear_cuadro_herramienta(6, "ck_ver_asunto_completo", "Mostrar Asunto Completo", "Consulta del total de horas aplicadas al cliente en el asunto indicado. No se utiliza para hacer partes, solo consulta", 1)
        ck_ver_asunto_completo.Font = New Font("arial", 8, FontStyle.Bold)
        ' Starts checked. While it is checked, the grid ignores the date, and
        ' generar_parte_cliente stops with a message, so the user has to uncheck it before
        ' generating.
        ck_ver_asunto_completo.Checked = True
        tt.SetToolTip(ck_ver_asunto_completo, "Muestra todas las horas del asunto. No sirve para hacer los partes")

        Dim ck_improductivos As CheckBox = New CheckBox
        ck_improductivos = f.crear_cuadro_herramienta(6, "ck_improductivos", "Mostrar Improductivos", "Si no está marcado no muestra las horas improductivas en el parte del cliente", 1)
        ck_improductivos.Font = New Font("arial", 8, FontStyle.Bold)
        ' Its state is passed as mostrar_improd to the workbook generator for each supervisor.
        ck_improductivos.Checked = True
        tt.SetToolTip(ck_improductivos, "Si no está marcado no muestra las horas improductivas en el parte del cliente")


        Dim ck_mi_directorio As CheckBox = New CheckBox
        ck_mi_directorio = f.crear_cuadro_herramienta(6, "ck_mi_directorio", "Guardar en C:\", "Guarda directamente en mi ordenador C:\, si es false guarda en la nass", 1)
        ck_mi_directorio.Font = New Font("arial", 8, FontStyle.Bold)
        ' Checked keeps the local folder as the base path; unchecked makes generar_parte_cliente
        ' switch to the shared network folder.
        ck_mi_directorio.Checked = True
        tt.SetToolTip(ck_mi_directorio, "Guarda directamente en mi ordenador C:\, si es false guarda en la nass")


        ' Cell (4,0) is left empty because crear_vista_datos_fecha puts the summary panel there,
        ' spanning two columns and four rows.
        tlp_opciones_revision.Controls.Add(lb_fecha, 0, 0)
        tlp_opciones_revision.Controls.Add(dtp_fecha_parte, 1, 0)

        tlp_opciones_revision.Controls.Add(bt_datos_fecha, 2, 0)
        tlp_opciones_revision.SetRowSpan(bt_datos_fecha, 2)

        tlp_opciones_revision.Controls.Add(gb_desbloquear_empleado, 9, 0)
        tlp_opciones_revision.SetRowSpan(gb_desbloquear_empleado, 2)


        tlp_opciones_revision.Controls.Add(ck_ver_asunto_completo, 0, 4)
        tlp_opciones_revision.Controls.Add(ck_mi_directorio, 10, 4)
        tlp_opciones_revision.Controls.Add(ck_improductivos, 14, 4)

        ' bt_generar_parte is a designer control, so the generation handler is attached once here,
        ' not inside the rebuilt views.
        AddHandler bt_generar_parte.Click, AddressOf generar_parte_cliente


        'código para poder buscar el empleado que quiera
        Dim lista_sup As List(Of String)
        ' Each Empleado instance holds its own list and serves one text box and its list box.
        ' Later, f.id_dato turns the text selected in tb_supervisor back into the id that
        ' generar_parte_cliente uses.
        Dim consulta_sup As String = "SELECT id_supervisor as id, concat_WS(', ', cod_supervisor, supervisor) as cod FROM gstpr_prod_supervisores;"
        lista_sup = f.consulta_lista_string(consulta_sup)
        Dim ecs As New Empleado(_auth_id, lista_sup, Now)
        AddHandler tb_supervisor.TextChanged, AddressOf ecs.tb_TextChanged
        AddHandler tb_supervisor.Click, AddressOf ecs.input_Click
        AddHandler lbx_supervisor.KeyUp, AddressOf ecs.lista_autocomplete_KeyUp

        ' The variable consulta_sup is reused for the OT list. This list is limited to OTs of this
        ' asunto that are not deleted, and tb_ot also opens it on GotFocus, which tb_supervisor
        ' does not.
        consulta_sup = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        Dim lista_ot As List(Of String) = f.consulta_lista_string(consulta_sup)
        Dim ecs_ot As New Empleado(_auth_id, lista_ot, Now)
        AddHandler tb_ot.TextChanged, AddressOf ecs_ot.tb_TextChanged
        AddHandler tb_ot.Click, AddressOf ecs_ot.input_Click
        AddHandler tb_ot.GotFocus, AddressOf ecs_ot.input_Click
        AddHandler lbx_ot.KeyUp, AddressOf ecs_ot.lista_autocomplete_KeyUp
        'c:\Solvirel_DoDoM\Partes_trabajo
        _ruta = Crear_directorio("C:\Solvirel_dodom\Partes_trabajo")
    End Sub
    ''' <summary>
    ''' Creates the folder if it is missing and returns it with a trailing backslash, so "C:\X"
    ''' becomes "C:\X\". Directory.CreateDirectory also creates any missing parent folders.
    ''' </summary>
    Private Function Crear_directorio(ruta As String) As String

        If Not Directory.Exists(ruta) Then
            Directory.CreateDirectory(ruta)
        End If

        Return ruta & "\"
    End Function
    ''' OTRAS FORMAS DE CARGAR LOS DATOS
    Private Sub crear_vista_datos_fecha()
        ' Rebuilds the results area from scratch. It is called by the load button, after a
        ' successful generation and after unmarking rows, so every one of these refreshes gets a
        ' new grid and new totals.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_datos_parte_cliente As GroupBox = New GroupBox()
        ' Finds the previous results groupbox by name and removes it from the layout. On the first
        ' call there is none, and the fresh GroupBox declared above is simply replaced further
        ' down.
        For Each ctrl In f.ObtenerControles(Of GroupBox)(Me)
            If ctrl.Name = "gb_datos_parte" Then
                gb_datos_parte_cliente = ctrl
                tlp_revisar_parte_cliente.Controls.Remove(gb_datos_parte_cliente)
                Exit For
            End If
        Next

        ' If the checkbox cannot be found, the placeholder CheckBox is unchecked, so the grid
        ' falls back to filtering by date.
        Dim ck_ver_asunto_completo_checked = False
        Dim ck_ver_asunto_completo As CheckBox = New CheckBox()
        For Each ctrl In f.ObtenerControles(Of CheckBox)(Me)
            If ctrl.Name = "ck_ver_asunto_completo" Then
                ck_ver_asunto_completo = ctrl
                Exit For
            End If
        Next
        If ck_ver_asunto_completo.Checked Then
            ck_ver_asunto_completo_checked = True
        End If

        gb_datos_parte_cliente = f.crear_groupbox_generico("gb_datos_parte", "Datos del parte diario del Cliente", "")

        Dim dgv_datos_parte As DataGridView = New DataGridView()
        dgv_datos_parte = crear_dgv_datos_parte(ck_ver_asunto_completo_checked)

        gb_datos_parte_cliente.Controls.Add(dgv_datos_parte)
        ' Row 3, spanning 15 columns and 12 rows, is where the grid sits inside
        ' tlp_revisar_parte_cliente.
        tlp_revisar_parte_cliente.Controls.Add(gb_datos_parte_cliente, 0, 3)
        tlp_revisar_parte_cliente.SetColumnSpan(gb_datos_parte_cliente, 15)
        tlp_revisar_parte_cliente.SetRowSpan(gb_datos_parte_cliente, 12)


        ' Removes the summary panel from the previous call so that only one panel occupies cell
        ' (4,0).
        tlp_opciones_revision.Controls.Remove(tlp_opciones_revision.GetControlFromPosition(4, 0))

        Dim tlp_resumen_datos_parte As TableLayoutPanel = New TableLayoutPanel()
        ' This must run after the grid has been added to the form, because
        ' crear_tlp_resumen_datos_parte finds dgv_datos_parte by name among the form's controls.
        tlp_resumen_datos_parte = crear_tlp_resumen_datos_parte()
        tlp_opciones_revision.Controls.Add(tlp_resumen_datos_parte, 4, 0)
        tlp_opciones_revision.SetColumnSpan(tlp_resumen_datos_parte, 2)
        tlp_opciones_revision.SetRowSpan(tlp_resumen_datos_parte, 4)
    End Sub
    ''' <summary>
    ''' Builds and runs the review query and returns a grid named dgv_datos_parte. When ck_asunto is
    ''' true, the query covers every date of the asunto; otherwise it covers only the chosen day.
    ''' </summary>
    Public Function crear_dgv_datos_parte(ck_asunto As Boolean) As DataGridView
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        'cargar fecha
        Dim fecha As String = ""
        Dim dtp_fecha_parte As DateTimePicker = New DateTimePicker()
        ' Takes the date from dtp_fecha_parte as yyyy-MM-dd. If the picker is not found, fecha
        ' stays "" and the query compares p.fecha with an empty string.
        For Each ctrl In f.ObtenerControles(Of DateTimePicker)(gb_opciones_revisar_parte_cliente)
            If ctrl.Name = "dtp_fecha_parte" Then
                fecha = CType(ctrl, DateTimePicker).Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next
        'modificar consulta si queremos ver todas las horas del asunto
        Dim parte_asunto As String = "SET @fecha='" & fecha & "', @asunto=" & _asunto & ";"
        Dim parte_fecha As String = " p.fecha=@fecha and "
        If ck_asunto Then
            parte_asunto = "SET @asunto=" & _asunto & ";"
            parte_fecha = ""
        End If

        Dim dt_datos_parte As New DataTable
        ' Returns one row per detail line that is not deleted, in sub-asuntos of the asunto, whose
        ' OT and client data are not deleted; HAVING drops lines with no hcl. A taller value of 0
        ' is shown blank, any grabar_cliente other than 'S' is shown as 'N', and any
        ' entregado_cliente other than '0' is shown as 'subido'. Other methods read the columns
        ' id_parte_datos, hcl, grabar_cliente, cod_ot, cod_supervisor and nombre_completo by name.
        dt_datos_parte = f.Consulta_datatable(parte_asunto & "
        SELECT
d.id_parte_datos,
p.fecha,
a.asunto,
s.cod_supervisor,
o.cod_ot,
e.nombre_completo,
e.dni,
cc.categoria_cliente,
IF(d.taller=0, '',d.taller) as taller,
d.hcl,
IF(d.grabar_cliente='S', 'S', 'N') as grabar_cliente,
thc.tipo_hora_cliente,
if(d.entregado_cliente='0', '', 'subido') as entr_cliente,
o.id_ot
FROM DodoM_partes_horas_datos as d
LEFT JOIN DodoM_partes_horas as p ON p.id_parte=d.id_parte and p.f_eliminar IS NULL
LEFT JOIN subasuntos as sb on sb.id_subasunto=d.id_subasunto
LEFT JOIN asuntos as a on a.id_asunto=sb.id_asunto
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot and o.f_eliminar IS NULL
LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=d.id_ot and c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor
LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN gstpr_prod_tipo_hora_cliente as thc on thc.id_tipo_hora_cliente=d.id_tipo_hora_cliente
LEFT JOIN DodoM_categoria_cliente_asunto as cca on cca.cod_empleado=e.cod_empleado AND cca.f_eliminar IS NULL AND cca.id_asunto=@asunto
LEFT JOIN gstpr_prod_categorias_clientes as cc on cc.id_categoria_cliente=cca.id_categoria_cliente
WHERE " & parte_fecha & " o.f_eliminar IS NULL and c.f_eliminar IS NULL AND d.id_subasunto IN (SELECT id_subasunto FROM subasuntos WHERE id_asunto IN (@asunto)) AND d.f_eliminar IS NULL 
GROUP BY o.id_ot, d.cod_empleado, d.id_tipo_hora,d.id_parte_datos 
HAVING hcl>0
ORDER BY p.fecha, o.cod_ot, e.nombre_completo")


        ' Both fields get the same table reference as the grid, so later changes to that table
        ' also show up through them.
        dt_copy = dt_datos_parte
        dt_filtrar = dt_copy
        Dim dgv As DataGridView = New DataGridView()
        dgv = f.crear_datagridview(dt_datos_parte, "dgv_datos_parte", 6, 0)
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Return dgv
    End Function

    ''' <summary>
    ''' Builds a filter box. Its groupbox Tag, "dgv_resumen_tnp", is the name of the grid that
    ''' filtrar_tnp will look for. The text box is named "asunto", and GetFiltroDatagrid only
    ''' filters the column whose name matches the text box name.
    ''' </summary>
    Function gb_filtro_asunto() As GroupBox

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim groupbox As New GroupBox
        groupbox = f.crear_groupbox_generico("gb_filtro_tnp", "Filtrar tnp por asunto", "dgv_resumen_tnp")

        Dim tlp_filtro_tnp As New TableLayoutPanel
        tlp_filtro_tnp = f.crear_tlp(1, 2, "Tlp_filtro_tnp", 1)

        Dim asunto As New TextBox
        asunto = f.crear_cuadro_herramienta(2, "asunto", "", 1, 1)
        Dim btn_filtro As New Button
        btn_filtro = f.crear_cuadro_herramienta(5, "bt_filtro_tnp", "Filtrar", "System.String", 1)
        ' filtrar_tnp passes this button's Tag to GetFiltroDatagrid as a type name, so the Tag
        ' must hold something that System.Type.GetType can resolve, such as System.String.
        AddHandler btn_filtro.Click, AddressOf filtrar_tnp

        tlp_filtro_tnp.Controls.Add(asunto, 0, 0)
        tlp_filtro_tnp.Controls.Add(btn_filtro, 0, 1)

        groupbox.Controls.Add(tlp_filtro_tnp)
        Return groupbox
    End Function
    ''' <summary>
    ''' Finds the parent groupbox of the clicked button, filters with its text box, shows the result
    ''' through a BindingSource on the grid named by the groupbox Tag, and sorts that grid by
    ''' numero_tnp. Any exception on the way is shown in a message box.
    ''' </summary>
    Private Sub filtrar_tnp(sender As Button, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim btnFiltro As New Button

        btnFiltro = sender

        Try

            Dim gb_padre As New GroupBox
            gb_padre = f.gb_padre(btnFiltro)
            Dim tbFiltro As New TextBox

            ' If there are several text boxes, the loop keeps the last one it finds.
            For Each ctrl In f.ObtenerControles(Of TextBox)(gb_padre)
                tbFiltro = ctrl
            Next

            Dim dgv As New DataGridView
            ' If no grid matches the Tag, dgv stays a new grid that is not on the form, and the
            ' result is not shown.
            For Each ctrl In f.ObtenerControles(Of DataGridView)(Me)
                If ctrl.Name = gb_padre.Tag Then
                    dgv = ctrl
                    Exit For
                End If
            Next

            Dim dtFiltrado As New DataTable
            dtFiltrado = GetFiltroDatagrid(tbFiltro, btnFiltro.Tag)

            Dim bdsfiltro As New BindingSource
            bdsfiltro.DataSource = dtFiltrado
            dgv.DataSource = bdsfiltro

            ' If the bound table has no numero_tnp column, Sort receives Nothing and throws, and
            ' the Catch below reports it.
            dgv.Sort(dgv.Columns("numero_tnp"), System.ComponentModel.ListSortDirection.Ascending)

        Catch ex As Exception
            MsgBox("No se puede realizar la búsqueda por: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the text box into a DataTable.Select filter. Each space-separated word becomes a LIKE
    ''' group over the columns whose name equals tb.Name and whose type is gtype, and the groups are
    ''' joined with "and". For a box named asunto with text "ab cd", the filter is "(asunto like
    ''' '%ab%')and (asunto like '%cd%')".
    ''' </summary>
    Function GetFiltroDatagrid(tb As TextBox, gtype As String) As DataTable

        Dim dtFiltrado As New DataTable
        ' This copy is only used to walk the column list; the rows are selected from dt_copy
        ' itself.
        dtFiltrado = dt_copy.Copy

        ' Two spaces in a row produce an empty word, and its '%%' pattern matches every value that
        ' is not null.
        Dim split As Integer = tb.Text.ToString.Split(" ").Count
        Dim sqlWhere As String = ""
        Dim sqlComplete As String = ""
        Dim clave As String = ""

        For index = 0 To split - 1
            ' Doubling each apostrophe keeps a quote typed by the user from ending the filter
            ' string literal.
            Dim val As String = tb.Text.ToString.Split(" ")(index).Replace("'", "''")

            If index = 0 Then
                Dim count As Integer = 0
                For Each col As DataColumn In dtFiltrado.Columns
                    clave = col.ColumnName
                    If tb.Name = clave And col.DataType = System.Type.GetType(gtype) Then
                        If count = 0 Then
                            sqlComplete = clave & " like '%" & val & "%'"
                        Else
                            sqlComplete = sqlComplete & " or " & clave & " like '%" & val & "%'"
                        End If
                        count += 1
                    End If
                Next
                sqlWhere = "(" & sqlComplete & ")"
            Else
                Dim count As Integer = 0
                For Each col As DataColumn In dtFiltrado.Columns
                    clave = col.ColumnName
                    If tb.Name = clave And col.DataType = System.Type.GetType(gtype) Then
                        If count = 0 Then
                            sqlComplete = clave & " like '%" & val & "%'"
                        Else
                            sqlComplete = sqlComplete & " or " & clave & " like '%" & val & "%'"
                        End If
                        count += 1
                    End If
                Next
                sqlWhere = sqlWhere & "and (" & sqlComplete & ")"
            End If
        Next

        Dim dtSearch As DataTable
        dtSearch = dt_copy.Clone
        Dim drSearch() As DataRow
        ' The sort argument is clave, which after the loops holds the name of the last column in
        ' the table.
        drSearch = dt_copy.Select(sqlWhere, clave)
        For Each dr As DataRow In drSearch
            dtSearch.ImportRow(dr)
        Next

        ' An empty box resets dt_copy from dt_original. Otherwise the filtered rows become the new
        ' dt_copy, so the next filter narrows this result instead of starting again from the full
        ' set.
        If tb.Text = "" Then
            dt_copy = dt_original.Copy
        Else
            dt_copy = dtSearch.Copy
        End If
        Return dt_copy

    End Function
    ''' <summary>
    ''' TABLE LAYOUT CON LAS CIFRAS QUE SALEN EN EL RESUMEN DEL PARTE
    ''' </summary>
    ''' <returns></returns>
    Function crear_tlp_resumen_datos_parte() As TableLayoutPanel
        ' Works out the summary figures from the rows currently in the grid, not from a new query.
        ' If no grid named dgv_datos_parte is on the form, it loops over an empty grid and every
        ' figure is zero.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)

        'Crear tablayout para recoger datos de los tnp
        Dim tlp_resumen_datos_parte As New TableLayoutPanel
        ' The labels are placed in rows 1 to 5 of columns 0 and 1; row 0 stays empty.
        tlp_resumen_datos_parte = f.crear_tlp(2, 6, "tlp_resumen_datos_parte", 1)

        Dim lb_total_ot As New Label
        Dim lb_total_empleados As New Label
        Dim lb_total_supervisores As New Label
        Dim lb_total_hcl_s As New Label
        Dim lb_total_hcl_n As New Label
        'labels donde se incorporan los datos

        lb_total_ot = f.crear_cuadro_herramienta(4, "lb_total_ot", "Total Ots", 1, 1)
        lb_total_empleados = f.crear_cuadro_herramienta(4, "lb_total_empleados", "Total Empleados", 2, 1)
        lb_total_supervisores = f.crear_cuadro_herramienta(4, "lb_total_supervisores", "TotalSupervisores", 3, 1)
        lb_total_hcl_s = f.crear_cuadro_herramienta(4, "lb_total_hcl_s", "Total Hcl Si Graban", 4, 1)
        lb_total_hcl_n = f.crear_cuadro_herramienta(4, "lb_total_hcl_n", "Total Hcl No Graban", 5, 1)


        Dim lb_total_ot_dato As New Label
        Dim lb_total_empleados_dato As New Label
        Dim lb_total_supervisores_dato As New Label
        Dim lb_total_hcl_s_dato As New Label
        Dim lb_total_hcl_n_dato As New Label
        'labels donde se incorporan los datos

        lb_total_ot_dato = f.crear_cuadro_herramienta(4, "lb_total_ot_dato", "", 6, 1)
        lb_total_empleados_dato = f.crear_cuadro_herramienta(4, "lb_total_empleados_dato", "", 7, 1)
        lb_total_supervisores_dato = f.crear_cuadro_herramienta(4, "lb_total_supervisores_dato", "", 8, 1)
        lb_total_hcl_s_dato = f.crear_cuadro_herramienta(4, "lb_total_hcl_s_dato", "", 9, 1)
        lb_total_hcl_n_dato = f.crear_cuadro_herramienta(4, "lb_total_hcl_n_dato", "", 10, 1)

        Dim list_ot As New List(Of String)
        Dim list_empleados As New List(Of String)
        Dim list_supervisor As New List(Of String)
        Dim total_hcl_si_graban As Double = 0
        Dim total_hcl_no_graban As Double = 0

        Dim dgv_datos_parte As New DataGridView
        For Each ctrl In f.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dgv_datos_parte" Then
                dgv_datos_parte = ctrl
                Exit For
            End If
        Next

        ' Each row adds its hcl to the 'S' or the 'N' total, depending on grabar_cliente, and adds
        ' its OT, supervisor and worker name to their lists if they are not there yet.
        For y = 0 To dgv_datos_parte.RowCount - 1

            ' A null hcl counts as 0, so such rows still take part in the distinct counts below.
            Dim hcl As Double = IIf(IsDBNull(dgv_datos_parte.Item("hcl", y).Value), 0, dgv_datos_parte.Item("hcl", y).Value)
            Select Case dgv_datos_parte.Item("grabar_cliente", y).Value
                Case "S"
                    total_hcl_si_graban = total_hcl_si_graban + hcl
                Case "N"
                    total_hcl_no_graban = total_hcl_no_graban + hcl
            End Select


            ' Null values are skipped, so a row without an OT, supervisor or worker does not add
            ' an empty entry to the count.
            If Not IsDBNull(dgv_datos_parte.Item("cod_ot", y).Value) Then
                If Not list_ot.Contains(dgv_datos_parte.Item("cod_ot", y).Value) And Not IsDBNull(dgv_datos_parte.Item("cod_ot", y).Value) Then
                    list_ot.Add(dgv_datos_parte.Item("cod_ot", y).Value)
                End If
            End If

            If Not IsDBNull(dgv_datos_parte.Item("cod_supervisor", y).Value) Then
                If Not list_supervisor.Contains(dgv_datos_parte.Item("cod_supervisor", y).Value) Then
                    list_supervisor.Add(dgv_datos_parte.Item("cod_supervisor", y).Value)
                End If
            End If

            If Not IsDBNull(dgv_datos_parte.Item("nombre_completo", y).Value) Then
                If Not list_empleados.Contains(dgv_datos_parte.Item("nombre_completo", y).Value) Then
                    list_empleados.Add(dgv_datos_parte.Item("nombre_completo", y).Value)
                End If
            End If
        Next
        ' The counts use the same two-decimal pattern as the hour totals; 1234.5 hours prints as
        ' 1,234.50, with separators from the current culture.
        lb_total_ot_dato.Text = Format(CDec(list_ot.Count), "##,##0.00")
        lb_total_empleados_dato.Text = Format(CDec(list_empleados.Count), "##,##0.00")
        lb_total_supervisores_dato.Text = Format(CDec(list_supervisor.Count), "##,##0.00")
        lb_total_hcl_s_dato.Text = Format(CDec(total_hcl_si_graban), "##,##0.00")
        lb_total_hcl_n_dato.Text = Format(CDec(total_hcl_no_graban), "##,##0.00")

        tlp_resumen_datos_parte.Controls.Add(lb_total_ot, 0, 1)
        tlp_resumen_datos_parte.Controls.Add(lb_total_empleados, 0, 2)
        tlp_resumen_datos_parte.Controls.Add(lb_total_supervisores, 0, 3)
        tlp_resumen_datos_parte.Controls.Add(lb_total_hcl_s, 0, 4)
        tlp_resumen_datos_parte.Controls.Add(lb_total_hcl_n, 0, 5)

        tlp_resumen_datos_parte.Controls.Add(lb_total_ot_dato, 1, 1)
        tlp_resumen_datos_parte.Controls.Add(lb_total_empleados_dato, 1, 2)
        tlp_resumen_datos_parte.Controls.Add(lb_total_supervisores_dato, 1, 3)
        tlp_resumen_datos_parte.Controls.Add(lb_total_hcl_s_dato, 1, 4)
        tlp_resumen_datos_parte.Controls.Add(lb_total_hcl_n_dato, 1, 5)

        Return tlp_resumen_datos_parte

    End Function

    ''' <summary>
    ''' Generates one workbook per client supervisor for the day in dtp_fecha. It gathers the detail
    ''' line ids along the way and marks them delivered only after every workbook has succeeded.
    ''' </summary>
    Private Sub generar_parte_cliente(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim ck_ver_asunto_completo As CheckBox = New CheckBox()
        ' Generation stays blocked while the all-dates checkbox is checked, because the grid would
        ' not then show the day being generated.
        For Each ctrl In f.ObtenerControles(Of CheckBox)(Me)
            If ctrl.Name = "ck_ver_asunto_completo" Then
                ck_ver_asunto_completo = ctrl
                Exit For
            End If
        Next
        If ck_ver_asunto_completo.Checked Then
            MsgBox("Desactivar check ver asunto completo. Proceso cancelado")
            Exit Sub
        End If

        Dim cod_contrato As String = f.Consulta_string("SELECT cod_contrato FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "cod_contrato")

        Dim id_ot As Integer = -1
        Dim id_supervisor As Integer = -1

        Dim radio As RadioButton = New RadioButton()
        ' The Tag of the checked radio button chooses the scope. "F" covers the whole day. "FS"
        ' limits to the supervisor typed in tb_supervisor. "FTS" limits to the OT in tb_ot and to
        ' its client supervisor. condicion1 filters the supervisor query, and condicion2 filters
        ' the OT and worker queries.
        radio = tlp_partes_cliente.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)

        Dim fecha As String = dtp_fecha.Value.ToString("yyyy-MM-dd")
        Dim condicion1 As String = ""
        Dim condicion2 As String = ""

        Select Case radio.Tag
            Case "F"
                condicion1 = ""
            Case "FS"
                id_supervisor = f.id_dato(tb_supervisor.Text)
                condicion1 = " AND s.id_supervisor = " & id_supervisor
            Case "FTS"
                id_ot = f.id_dato(tb_ot.Text)
                id_supervisor = f.Consulta_string("SELECT id_supervisor FROM DodoM_ots_datos_cliente WHERE f_eliminar IS NULL AND id_ot = " & id_ot, "id_supervisor")
                condicion1 = " AND s.id_supervisor = " & id_supervisor
                condicion2 = " AND p.id_ot = " & id_ot
        End Select

        'sacar los id_parte_datos para volver a ponerlos en null antes de resetear todo
        Dim list_id_partes_datos_cliente As New List(Of String)
        Dim dt_id_parte_datos As New DataTable
        ' Returns one row per client supervisor, grouped by the constant EMPRESA and the
        ' supervisor id. It only looks at detail lines of the asunto on that day that are not
        ' delivered and not deleted, and leaves out OT codes containing "ot". Each row also
        ' carries the contract joined by asunto.
        dt_id_parte_datos = f.Consulta_datatable("SET @fecha='" & fecha & "', @asunto=" & _asunto & ";
SELECT
'1002' as EMPRESA,
c.id_contrato_cliente,
c.cod_contrato,
s.cod_supervisor as SUPERVISOR,
d.id_supervisor
FROM DodoM_partes_horas_datos as p
LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot AND o.f_eliminar IS NULL 
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=p.id_ot AND d.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores As s On s.id_supervisor=d.id_supervisor
LEFT JOIN DodoM_contrato_cliente As c On c.id_asunto=@asunto
WHERE p.id_subasunto IN ( SELECT s.id_subasunto FROM subasuntos as s WHERE id_asunto = @asunto ) AND not o.cod_ot LIKE '%ot%' AND p.entregado_cliente = '0' AND p.f_eliminar IS NULL AND p.id_parte IN ( SELECT pt.id_parte FROM DodoM_partes_horas as pt 
WHERE pt.fecha = @fecha AND pt.f_eliminar IS NULL ) " & condicion1 & " GROUP BY EMPRESA, d.id_supervisor")

        Dim count_tabla As Integer = 0
        Dim todo_correcto As Boolean = True


        For Each n In dt_id_parte_datos.Rows
            count_tabla = count_tabla + 1

            ' Lines whose OT has no client supervisor do not get a workbook.
            If IsDBNull(n.Item("id_supervisor")) Then Continue For
            Dim id_supervisor_cliente As Integer = n.Item("id_supervisor")
            Dim EMPRESA As String = n.Item("EMPRESA")
            Dim SUPERVISOR As String = n.Item("SUPERVISOR")
            Dim cod_contrato_cliente As String = n.Item("cod_contrato")

            Dim ht_cabecera_parte_cliente As New Hashtable From {
                {"EMPRESA", EMPRESA},
                {"SUPERVISOR", SUPERVISOR},
                {"cod_contrato", cod_contrato_cliente},
                {"fecha", fecha}
            }
            Dim dt_parte_cliente_cabecera_ot As New DataTable
            ' Returns one header row per OT of this supervisor on that day. terminado is 'S' when
            ' the OT has an f_fin date in DodoM_ots_fechas, and 'N' otherwise.
            dt_parte_cliente_cabecera_ot = f.Consulta_datatable("SET @fecha='" & fecha & "', @asunto=" & _asunto & ";
SELECT
d.id_supervisor,
o.cod_ot as ST,
IF(f.f_fin IS NULL, 'N', 'S') as terminado,
d.descripcion,
p.id_ot
FROM DodoM_partes_horas_datos as p
LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot AND o.f_eliminar IS NULL AND not o.cod_ot LIKE '%ot%' 
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot and d.f_eliminar IS NULL
LEFT JOIN DodoM_ots_fechas as f on f.id_ot=o.id_ot
LEFT JOIN gstpr_prod_supervisores As s On s.id_supervisor=d.id_supervisor
WHERE p.id_subasunto IN ( SELECT s.id_subasunto FROM subasuntos as s WHERE id_asunto = @asunto ) AND p.entregado_cliente = '0' AND p.f_eliminar IS NULL 
AND p.id_parte IN ( SELECT pt.id_parte FROM DodoM_partes_horas as pt WHERE pt.fecha = @fecha AND pt.f_eliminar IS NULL ) 
AND d.id_supervisor = " & id_supervisor_cliente & condicion2 & " GROUP BY p.id_ot"
        )

            Dim list_cabecera_ot As New List(Of Hashtable)
            For Each c In dt_parte_cliente_cabecera_ot.Rows
                Dim ht_cabecera_ot As New Hashtable From {
                    {"id_supervisor", c.Item("id_supervisor")},
                    {"ST", c.Item("ST")},
                    {"terminado", c.Item("terminado")},
                    {"descripcion", c.Item("descripcion")},
                    {"id_ot", c.Item("id_ot")}
                }
                list_cabecera_ot.Add(ht_cabecera_ot)
            Next


            Dim dt_datos_parte_cliente As New DataTable
            ' Returns one row per worker name. A null or empty grabar_cliente becomes 'N', and
            ' night lines (Nocturna=1) run from 19:00 to 7:00 while other lines run from 7:00 to
            ' 15:00. This query has no entregado_cliente condition, so the ids it concatenates
            ' cover all of that worker's lines on the day under this supervisor.
            dt_datos_parte_cliente = f.Consulta_datatable("SET @fecha='" & fecha & "', @asunto=" & _asunto & ";
SELECT
p.id_subasunto,
e.nombre_completo As NOMBRE,
e.dni_sf As DNI,
IF(ISNULL(p.grabar_cliente) or p.grabar_cliente='', 'N', p.grabar_cliente) As GRABAR,
cc.categoria_cliente As `CATEG.`,
If(p.Nocturna=1,'19:00','7:00') AS inicio,
If(p.Nocturna=1,'7:00','15:00') AS fin,
GROUP_CONCAT(p.id_parte_datos) as id_parte_datos
FROM DodoM_partes_horas_datos as p
LEFT JOIN empleados As e On e.cod_empleado=p.cod_empleado
LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot AND o.f_eliminar IS NULL AND not o.cod_ot LIKE '%ot%' 
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot and d.f_eliminar IS NULL
LEFT JOIN DodoM_partes_horas as pt on pt.id_parte=p.id_parte and pt.f_eliminar IS NULL
LEFT JOIN DodoM_categoria_cliente_asunto As c On c.cod_empleado=p.cod_empleado AND c.id_asunto=@asunto AND c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_categorias_clientes As cc On cc.id_categoria_cliente=c.id_categoria_cliente 
WHERE p.f_eliminar IS NULL AND p.id_subasunto IN ( SELECT s.id_subasunto FROM subasuntos as s WHERE id_asunto = @asunto ) 
AND pt.fecha = @fecha AND d.id_supervisor = " & id_supervisor_cliente & condicion2 & " GROUP BY e.nombre_completo")

            Dim list_parte_cliente_datos As New List(Of Hashtable)
            For Each d In dt_datos_parte_cliente.Rows
                Dim string_separado As String
                Dim ht_datos_parte_cliente As New Hashtable From {
                    {"NOMBRE", d.Item("NOMBRE")},
                    {"DNI", d.Item("DNI")},
                    {"GRABAR", d.Item("GRABAR")},
                    {"CATEG.", d.Item("CATEG.")},
                    {"inicio", d.Item("inicio")},
                    {"fin", d.Item("fin")}
                }
                list_parte_cliente_datos.Add(ht_datos_parte_cliente)


                ' A concatenated value such as "12,15" splits into 12 and 15. The id list is
                ' shared by all supervisors in the run, so an id appears in it only once overall.
                Dim count_id As Integer = d.Item("id_parte_datos").ToString.Split(",").Count - 1
                For z = 0 To count_id
                    string_separado = d.Item("id_parte_datos").ToString.Split(",")(z)
                    If Not list_id_partes_datos_cliente.Contains(string_separado) Then
                        list_id_partes_datos_cliente.Add(string_separado)
                    End If
                Next
            Next

            Dim dt_parte_cliente_datos As New DataTable
            ' Sums each worker's hours per OT and grabar value: hcl_N for hour types 1, 6 and 9,
            ' hcl_E for types 2, 3, 4, 5, 16 and 17, hcl_fuera where taller is 1, and hcl_improd
            ' where an unproductive code exists. Groups with neither N nor E hours are dropped.
            ' The query is filtered only by date, asunto and delivery state, so it returns the
            ' same rows on every pass of the loop.
            dt_parte_cliente_datos = f.Consulta_datatable("SET @fecha='" & fecha & "', @asunto=" & _asunto & ";
SELECT
    e.dni_sf AS DNI,
    p.grabar_cliente AS GRABAR,

    SUM(CASE WHEN p.id_tipo_hora IN (1,6,9)
             THEN p.hcl ELSE 0 END) AS hcl_N,

    SUM(CASE WHEN p.id_tipo_hora IN (2,3,4,5,16,17)
             THEN p.hcl ELSE 0 END) AS hcl_E,

    MAX(CASE WHEN p.id_tipo_hora IN (2,3,4,5,16,17)
             THEN tc.tipo_hora_cliente ELSE NULL END) AS Tipo_HE,

    SUM(CASE WHEN p.taller = 1
             THEN p.hcl ELSE 0 END) AS hcl_fuera,

    SUM(CASE WHEN i.codigo_improd IS NOT NULL
             THEN p.hcl ELSE 0 END) AS hcl_improd,

    MAX(CONCAT(i.codigo_improd, ' ', i.definicion)) AS COD_PERDIDAS,

    o.cod_ot AS ST,
    p.id_ot,
    'SOLVIREL' AS EMPRESA

FROM DodoM_partes_horas_datos p

INNER JOIN DodoM_partes_horas pt
    ON pt.id_parte = p.id_parte
    AND pt.fecha = @fecha
    AND pt.f_eliminar IS NULL

INNER JOIN subasuntos s
    ON s.id_subasunto = p.id_subasunto
    AND s.id_asunto = @asunto

LEFT JOIN empleados e
    ON e.cod_empleado = p.cod_empleado

LEFT JOIN DodoM_ots o
    ON o.id_ot = p.id_ot
    AND o.f_eliminar IS NULL
    AND o.cod_ot NOT LIKE '%ot%'

LEFT JOIN gstpr_prod_codigo_improductivo i
    ON i.id_cod_improductivo = p.id_cod_improductivo

LEFT JOIN gstpr_prod_tipo_hora_cliente tc
    ON tc.id_tipo_hora_cliente = p.id_tipo_hora_cliente

WHERE
    p.entregado_cliente = '0'
    AND p.f_eliminar IS NULL

GROUP BY
    p.id_ot,
    p.cod_empleado,
    p.grabar_cliente

HAVING
    hcl_N > 0 OR hcl_E > 0;")


            Dim list_recursos As New List(Of Hashtable)
            For Each r In dt_parte_cliente_datos.Rows
                Dim ht_recursos As New Hashtable From {
                        {"DNI", r.Item("DNI")},
                        {"GRABAR", r.Item("GRABAR")},
                        {"hcl_N", r.Item("hcl_N")},
                        {"hcl_E", r.Item("hcl_E")},
                        {"Tipo_HE", r.Item("Tipo_HE")},
                        {"hcl_fuera", r.Item("hcl_fuera")},
                        {"hcl_improd", r.Item("hcl_improd")},
                        {"COD_PERDIDAS", r.Item("COD_PERDIDAS")},
                        {"ST", r.Item("ST")},
                        {"id_ot", r.Item("id_ot")},
                        {"EMPRESA", r.Item("EMPRESA")}
                    }
                list_recursos.Add(ht_recursos)
            Next


            ' Both checkboxes are looked up again on each pass, inside tlp_opciones_revision,
            ' where Load placed them.
            Dim ck_improductivos As CheckBox = New CheckBox()
            For Each ctrl In f.ObtenerControles(Of CheckBox)(tlp_opciones_revision)
                If ctrl.Name = "ck_improductivos" Then
                    ck_improductivos = ctrl
                    Exit For
                End If
            Next
            Dim mostrar_improd As Boolean = True
            If Not ck_improductivos.Checked Then
                mostrar_improd = False
            End If

            ' This is the base folder when ck_mi_directorio is checked; unchecked replaces it with
            ' the shared network folder.
            Dim direct As String = "C:\Solvirel_dodom\Partes_trabajo"

            Dim ck_mi_directorio As CheckBox = New CheckBox()
            For Each ctrl In f.ObtenerControles(Of CheckBox)(tlp_opciones_revision)
                If ctrl.Name = "ck_mi_directorio" Then
                    ck_mi_directorio = ctrl
                    Exit For
                End If
            Next
            If Not ck_mi_directorio.Checked Then
                direct = "\\fileserver.example\Parada\3.- Produccion\3_1 Control de Costes\Partes_trabajo"
            End If

            ' Builds the path base\Partes_cliente\<contract with "/" replaced by
            ' "_">\<month>-<year>\<fecha>. Because CreateDirectory also creates missing parents,
            ' the unconditional call on the last level is what makes sure _ruta ends up pointing
            ' at the date folder.
            _ruta = Crear_directorio(direct)
            If Not Directory.Exists(direct & "\Partes_cliente") Then
                _ruta = Crear_directorio(direct & "\Partes_cliente")
            End If
            If Not Directory.Exists(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_")) Then
                _ruta = Crear_directorio(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_"))
            End If
            ' fecha is yyyy-MM-dd, so splitting on "-" gives the year at index 0 and the month at
            ' index 1. MonthName turns a month value of "03" into the name of the third month in
            ' the current culture.
            Dim mes As String = MonthName(Split(fecha, "-")(1)) & "-" & Split(fecha, "-")(0)
            If Not Directory.Exists(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_") & "\" & mes) Then
                _ruta = Crear_directorio(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_").Replace("/", "_") & "\" & mes)
            End If

            ' fecha contains "-" and no "/", so the Replace call leaves it unchanged.
            If Not Directory.Exists(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_").Replace("/", "_") & "\" & mes & "\" & fecha.Replace("/", "_")) Then
                _ruta = Crear_directorio(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_").Replace("/", "_") & "\" & mes & "\" & fecha.Replace("/", "_"))
            End If
            _ruta = Crear_directorio(direct & "\Partes_cliente\" & cod_contrato_cliente.Replace("/", "_").Replace("/", "_") & "\" & mes & "\" & fecha.Replace("/", "_"))

            Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

            ' The results of all workbooks together decide whether the hours are marked
            ' delivered.
            Dim resultado As Boolean = fe.generar_parte_norravex_NUEVO(_ruta, ht_cabecera_parte_cliente, list_cabecera_ot, list_parte_cliente_datos, list_recursos, mostrar_improd)

            If Not resultado Then
                todo_correcto = False
            End If
        Next

        ' Hours are marked delivered and the grid is rebuilt once, after the last workbook, and
        ' only when every workbook succeeded.
        If count_tabla > 0 Then
            ' When the supervisor query returns no rows, count_tabla stays 0 and neither message
            ' is shown.
            If todo_correcto Then
                ' Marks every collected id as delivered, then rebuilds the grid so that these
                ' lines show 'subido'.
                cerrar_horas_pasadas_cliente(list_id_partes_datos_cliente)
                crear_vista_datos_fecha()
                MsgBox("El proceso se ha realizdo correctamente")
            Else
                MsgBox("No se ha completado el proceso. Revisa los partes.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The sender is dtp_fecha_parte, attached in Load.
    ''' </summary>
    Private Sub igualar_fechas(sender As Object, e As EventArgs)
        Dim fec As New DateTimePicker
        fec = sender
        dtp_fecha.Value = fec.Value
    End Sub
    ''' <summary>
    ''' Builds one record per id with entregado_cliente set to "1" and hands them to
    ''' update_multiple_tabla, which matches rows by id_parte_datos. An empty list makes no update
    ''' call at all.
    ''' </summary>
    Function cerrar_horas_pasadas_cliente(lista_id_parte_datos As List(Of String)) As Boolean
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim resultado As Boolean = False

        'creo una hashtable para pasar los datos a la tabla 
        Dim list_ht_parte_datos As New List(Of Hashtable)

        For Each id_part In lista_id_parte_datos
            Dim ht_parte_datos As New Hashtable From {
                {"id_parte_datos", id_part},
                {"entregado_cliente", "1"}
            }
            list_ht_parte_datos.Add(ht_parte_datos)
        Next

        If Not list_ht_parte_datos.Count = 0 Then
            Dim dt2 As New DataTable
            f.update_multiple_tabla(list_ht_parte_datos, "DodoM_partes_horas_datos", "id_parte_datos", dt2)
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Builds the "Partes Subidos" groupbox: a one-cell table holding the button that runs
    ''' recuperar_empleado_en_parte_cliente.
    ''' </summary>
    Function crear_gb_recuperar_empleado_en_parte_cliente() As GroupBox

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim groupbox As New GroupBox
        groupbox = f.crear_groupbox_generico("gb_recuperar_empleado_en_parte_cliente", "Partes Subidos", "Vuelve a poner a los empleados en disposicion para ser incluidos en el parte del cliente")

        Dim btt As New Button

        Dim tlp_recuperar_empleado As New TableLayoutPanel
        tlp_recuperar_empleado.Location = New Point(1, 1)
        tlp_recuperar_empleado.Name = "tlp_recuperar_empleado"

        tlp_recuperar_empleado.ColumnCount = 1
        tlp_recuperar_empleado.RowCount = 1
        tlp_recuperar_empleado.AutoSize = True
        tlp_recuperar_empleado.AutoSizeMode = AutoSizeMode.GrowAndShrink

        For x = 0 To tlp_recuperar_empleado.RowCount - 1
            ' With one row and one column, each percent style is 1/1, so the single cell takes all
            ' the space.
            tlp_recuperar_empleado.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_recuperar_empleado.RowCount))
        Next
        For y = 0 To tlp_recuperar_empleado.ColumnCount - 1
            tlp_recuperar_empleado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_recuperar_empleado.ColumnCount))
        Next

        tlp_recuperar_empleado.Dock = DockStyle.Fill

        btt = f.crear_cuadro_herramienta(5, "btt1", "Desmarcar Empleados", "Vuelve a poner a los empleados en disposicion para ser incluidos en el parte del cliente", 1)
        AddHandler btt.Click, AddressOf recuperar_empleado_en_parte_cliente

        tlp_recuperar_empleado.Controls.Add(btt, 0, 0)
        groupbox.Controls.Add(tlp_recuperar_empleado)
        Return groupbox

    End Function
    ''' <summary>
    ''' Sets entregado_cliente back to "0" for the rows selected in the grid, so they can go into a
    ''' client report again, and then rebuilds the view. With no rows selected, it does nothing and
    ''' shows no message.
    ''' </summary>
    Private Sub recuperar_empleado_en_parte_cliente(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim btnFiltro As New Button

        btnFiltro = sender

        Dim dgv_datos_parte As New DataGridView
        For Each ctrl In f.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dgv_datos_parte" Then
                dgv_datos_parte = ctrl
                Exit For
            End If
        Next

        Dim list_ht_parte_datos As New List(Of Hashtable)
        Dim list_id As New List(Of String)
        Dim id_parte_datos As Integer

        If dgv_datos_parte.SelectedRows.Count > 0 Then

            ' SelectedRows only contains rows selected as whole rows; selected single cells are
            ' not included.
            For Each row In dgv_datos_parte.SelectedRows
                list_id.Add(dgv_datos_parte.Rows(row.index).Cells("id_parte_datos").Value)
            Next

            For x = 0 To list_id.Count - 1

                ' Each id goes through String into the Integer id_parte_datos, so the grid column
                ' has to hold numeric values.
                id_parte_datos = list_id(x)

                Dim ht_parte_datos As New Hashtable From {
                {"id_parte_datos", id_parte_datos},
                {"entregado_cliente", "0"}
            }
                list_ht_parte_datos.Add(ht_parte_datos)

            Next

            If Not list_ht_parte_datos.Count = 0 Then
                Dim dtAD As New DataTable
                f.update_multiple_tabla(list_ht_parte_datos, "DodoM_partes_horas_datos", "id_parte_datos", dtAD)
            End If
            MsgBox("Proceso concluido")
            crear_vista_datos_fecha()
        End If
    End Sub
End Class
