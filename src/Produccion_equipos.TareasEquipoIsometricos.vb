' Event handlers for the production-equipment form that let a user add typed tasks to an equipment
' unit, list those tasks, list the isometrics attached to a chosen task, and link or unlink a task
' and an isometric. Every handler finds its panels at run time by control name under
' tlp_produccion_equipos and gb_multifuncional, so those names are a contract between the builders
' and the readers. A selection is read back as the button whose Tag equals 1, and its id comes
' from the "(id) text" caption that the list builders write. The order of use matters:
' boton_ver_tareas_equipo builds the task list, a click on a task builds the isometric list, and
' the link and unlink handlers read the selections left in those lists.
Imports System.Net.Mail
Imports Microsoft.VisualBasic.FileIO
Imports Renci.SshNet
Imports Document = iTextSharp.text.Document
Imports OpenPop.Mime
Imports OpenPop.Pop3


Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates a task row for the equipment whose id is held in the clicked button's parent Tag.
    ''' The description is the text of the first TextBox found in that same parent. The user picks
    ''' the task type from a modal dialog. Any failed check, and any insert that reports zero rows,
    ''' ends at the single message after the If block.
    ''' </summary>
    Private Sub boton_crear_tarea_equipo(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton As New Button
        boton = sender
        Dim id_equipo As Integer = boton.Parent.Tag
        Dim celda As Integer = boton.Parent.Tag

        Dim textbox_equipo As New TextBox

        Dim textbox_vacio As String = ""
        ' Only the first TextBox returned is read, because the loop exits straight away; if there
        ' is none, the description stays empty and the guard below rejects it.
        For Each textbox_equipo In funciones.ObtenerControles(Of TextBox)(boton.Parent)
            textbox_vacio = textbox_equipo.Text
            Exit For
        Next

        ' VB's And does not short-circuit, so both sides are evaluated. This is harmless here
        ' because both are plain values.
        If id_equipo > 0 And textbox_vacio.Length > 0 Then


            Dim id_tipo_tarea As Integer = -1

            Dim seleccionar_tipo_tarea As New Seleccionar_tarea_tipo
            seleccionar_tipo_tarea._id_cliente = _id_cliente
            seleccionar_tipo_tarea._asunto = _asunto
            seleccionar_tipo_tarea._auth_id = _auth_id
            seleccionar_tipo_tarea.StartPosition = FormStartPosition.CenterParent
            ' A closed or cancelled dialog leaves id_tipo_tarea at -1, which the next check treats
            ' as a cancellation.
            If seleccionar_tipo_tarea.ShowDialog = DialogResult.OK Then
                id_tipo_tarea = seleccionar_tipo_tarea.SelectedOption

            End If

            If id_tipo_tarea = -1 Then
                MsgBox("El proceso se ha cancelado")
                Exit Sub
            End If


            ' The column names must match the fields of DodoM_tipificado_tareas that insert_tabla
            ' writes. The row stores the equipment id, the description, the task type, the
            ' creating user (_auth_id) and the creation time.
            Dim tarea_tipo As New DataTable
            tarea_tipo.Columns.Add("id_unidad_equipo")
            tarea_tipo.Columns.Add("descripcion")
            tarea_tipo.Columns.Add("id_tarea_tipo")
            tarea_tipo.Columns.Add("e_crear")
            tarea_tipo.Columns.Add("f_crear")

            tarea_tipo.Rows.Add(id_equipo, textbox_vacio, id_tipo_tarea, _auth_id, Now())

            ' On a positive insert count the task list is rebuilt at once, so the new task shows
            ' without a separate refresh.
            If funciones.insert_tabla(tarea_tipo, "DodoM_tipificado_tareas") > 0 Then

                MsgBox("Se ha creado la tarea para el equipo seleccionado")
                boton_ver_tareas_equipo()
                Exit Sub
            End If
        End If

        MsgBox("No se ha creado el vinculo ot-linea_preciario, revise los datos introducidos")


    End Sub
    ''' <summary>
    ''' Rebuilds the "Tareas del equipo" list for the equipment unit whose id sits in gb_tareas.Tag.
    ''' It removes and disposes any earlier list first, so repeated calls never stack panels in the
    ''' same cell.
    ''' </summary>
    Private Sub boton_ver_tareas_equipo()

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'el contenedor de los datos
        Dim gb_multifuncional As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If control.Name = "gb_multifuncional" Then
                gb_multifuncional = control
                Exit For
            End If
        Next

        Dim gb_tareas As New GroupBox
        ' gb_tareas is reset to Nothing so the check below can tell when no task panel exists yet,
        ' meaning no equipment has been chosen.
        gb_tareas = Nothing
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(gb_multifuncional)
            If control.Name = "gb_tareas" Then
                gb_tareas = control
                Exit For

            End If

        Next
        If IsNothing(gb_tareas) = True Then
            MsgBox("No ha seleccionado equipo.Proceso cancelado")
            Exit Sub
        End If

        Dim tlp_tareas_equipos As New TableLayoutPanel

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If control.Name = "tlp_tareas_equipo" Then
                tlp_tareas_equipos = control
                Exit For
            End If
        Next
        Dim gb_listado_tareas As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_tareas_equipos)
            If control.Name = "gb_listado_tareas" Then
                gb_listado_tareas = control
                ' The old list is removed before the query runs. If the query then returns no
                ' rows, the method exits and leaves the area empty rather than showing stale
                ' tasks.
                tlp_tareas_equipos.Controls.Remove(gb_listado_tareas)
                gb_listado_tareas.Dispose()
                Exit For
            End If
        Next


        Dim id_unidad_dato As String = gb_tareas.Tag

        Dim tlp_tareas As New TableLayoutPanel

        Dim datatable_vista_tlp_tareas As New DataTable
        ' Rows with f_eliminar set are soft-deleted and stay hidden. The unit id is joined
        ' straight into the SQL text.
        datatable_vista_tlp_tareas = funciones.Consulta_datatable("SELECT id_tipificado_tarea , descripcion  FROM DodoM_tipificado_tareas 
WHERE f_eliminar IS NULL AND id_unidad_equipo = " & id_unidad_dato)


        If datatable_vista_tlp_tareas.Rows.Count = 0 Then
            Exit Sub
        End If


        ' At least 3 rows are laid out, plus one spare. For example, 2 tasks give 4 layout rows,
        ' and 5 tasks give 6.
        Dim filas As Integer = 3
        If datatable_vista_tlp_tareas.Rows.Count >= 3 Then filas = datatable_vista_tlp_tareas.Rows.Count
        Dim lista_id_marcados As New List(Of String)
        'creamos el tlp
        tlp_tareas = funciones.crear_tlp(1, filas + 1, "tlp_tareas", 1)

        If datatable_vista_tlp_tareas.Rows.Count <> 0 Then
            For Each fila In datatable_vista_tlp_tareas.Rows

                Dim indice As Integer = datatable_vista_tlp_tareas.Rows.IndexOf(fila)
                Dim boton_tarea As New Button
                ' The caption "(id) descripcion" is the text that the link and unlink handlers
                ' later pass to funciones.id_dato to get the task id back.
                boton_tarea = funciones.crear_cuadro_herramienta(FormBorderStyle.FixedToolWindow, "bt_" & fila("id_tipificado_tarea"), "(" & fila("id_tipificado_tarea") & ") " & fila("descripcion"), 0, 1)
                ' Both handlers run in the order they are added: seleccionar_boton_unico runs
                ' first, then the isometric list is built for the clicked task.
                AddHandler boton_tarea.Click, AddressOf seleccionar_boton_unico
                AddHandler boton_tarea.Click, AddressOf boton_ver_isometricos_tareas

                tlp_tareas.Controls.Add(boton_tarea, 0, indice)

                lista_id_marcados.Add(fila("id_tipificado_tarea"))


            Next

        End If


        tlp_tareas.RowStyles.Clear()
        For i = 0 To tlp_tareas.RowCount - 1
            ' Each row gets an equal share of the panel height, with a floor of 30 px. For
            ' example, a height of 100 over 4 rows gives 25, which is raised to 30; the panel then
            ' scrolls because AutoScroll is on.
            Dim alto_constante As Integer = tlp_tareas.Height / tlp_tareas.RowCount
            If alto_constante < 30 Then alto_constante = 30
            tlp_tareas.RowStyles.Add(New RowStyle(SizeType.Absolute, alto_constante))
        Next


        tlp_tareas.AutoScroll = True

        gb_listado_tareas = funciones.crear_groupbox_generico("gb_listado_tareas", "Tareas del equipo", 1)
        gb_listado_tareas.Controls.Add(tlp_tareas)
        ' The list goes in column 0, row 2 and spans 4 columns. That leaves column 4 onwards for
        ' the isometric list placed by boton_ver_isometricos_tareas.
        tlp_tareas_equipos.Controls.Add(gb_listado_tareas, 0, 2)
        tlp_tareas_equipos.SetColumnSpan(gb_listado_tareas, 4)
        tlp_tareas_equipos.SetRowSpan(gb_listado_tareas, 6)


    End Sub

    ''' <summary>
    ''' Links the selected task to the isometric whose id is parsed from the first TextBox in
    ''' tlp_filtro_iso. It inserts a DodoM_tipificado_tareas_iso row with progress 0. If either id
    ''' is missing or not positive, nothing is written and no message is shown.
    ''' </summary>
    Private Sub boton_vincular_tarea_iso(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton_general As New Button
        boton_general = sender


        Dim gb_multifuncional As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If control.Name = "gb_multifuncional" Then
                gb_multifuncional = control
                Exit For
            End If
        Next


        Dim gb_listado_tareas As New GroupBox

        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(gb_multifuncional)
            If control.Name = "gb_listado_tareas" Then
                gb_listado_tareas = control
                Exit For
            End If
        Next


        Dim tlp_tareas As New TableLayoutPanel

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_listado_tareas)
            If control.Name = "tlp_tareas" Then
                tlp_tareas = control


                Exit For
            End If
        Next

        Dim tipificado_tarea_id As Integer = -1
        Dim boton_tarea As New Button

        For Each control As Control In funciones.ObtenerControles(Of Button)(tlp_tareas)
            ' The selected task is the first button in tlp_tareas whose Tag equals 1; its id is
            ' read back from the caption.
            If control.Tag = 1 Then
                boton_tarea = control
                tipificado_tarea_id = funciones.id_dato(boton_tarea.Text)
                Exit For
            End If
        Next


        Dim tlp_filtro_iso As New TableLayoutPanel
        Dim tb_filtro_iso As New TextBox
        Dim isometrico_id As Integer = -1

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If control.Name = "tlp_filtro_iso" Then
                tlp_filtro_iso = control
                Exit For
            End If
        Next
        ' Only the first TextBox in the filter panel is read.
        For Each control As Control In funciones.ObtenerControles(Of TextBox)(tlp_filtro_iso)
            tb_filtro_iso = control
            isometrico_id = funciones.id_dato(tb_filtro_iso.Text)
            Exit For
        Next

        If tipificado_tarea_id > 0 And isometrico_id > 0 Then
            Dim datatable_tipificado_vinculado As New DataTable
            datatable_tipificado_vinculado.Columns.Add("id_tipificado_tarea")
            datatable_tipificado_vinculado.Columns.Add("id_isometrico")
            datatable_tipificado_vinculado.Columns.Add("porc_avance")
            datatable_tipificado_vinculado.Columns.Add("e_crear")
            datatable_tipificado_vinculado.Columns.Add("f_crear")
            datatable_tipificado_vinculado.Rows.Add(tipificado_tarea_id, isometrico_id, 0, _auth_id, Now())
            ' Success here means any result other than -1, which differs from the "> 0" test used
            ' when a task is created.
            If funciones.insert_tabla(datatable_tipificado_vinculado, "DodoM_tipificado_tareas_iso") <> -1 Then
                MsgBox("Se ha vincula la tarea con el isométrico seleccionado")
            Else
                MsgBox("No se ha vincula la tarea con el isométrico seleccionado, revise los datos introducidos")

            End If
        End If


    End Sub
    ''' <summary>
    ''' Unlinks the selected task from the selected isometric. Both are read as the Tag = 1 buttons
    ''' in tlp_tareas and tlp_isos, so the isometric list must have been built first by clicking a
    ''' task.
    ''' </summary>
    Private Sub boton_desvincular_tarea_iso(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton_general As New Button
        boton_general = sender


        Dim gb_multifuncional As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If control.Name = "gb_multifuncional" Then
                gb_multifuncional = control
                Exit For
            End If
        Next


        Dim gb_listado_tareas As New GroupBox

        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(gb_multifuncional)
            If control.Name = "gb_listado_tareas" Then
                gb_listado_tareas = control
                Exit For
            End If
        Next


        Dim tlp_tareas As New TableLayoutPanel

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_listado_tareas)
            If control.Name = "tlp_tareas" Then
                tlp_tareas = control


                Exit For
            End If
        Next


        Dim tipificado_tarea_id As Integer = -1
        Dim boton_tarea As New Button

        For Each control As Control In funciones.ObtenerControles(Of Button)(tlp_tareas)
            If control.Tag = 1 Then
                boton_tarea = control
                tipificado_tarea_id = funciones.id_dato(boton_tarea.Text)
                Exit For
            End If
        Next

        Dim gb_listado_isos As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(gb_multifuncional)
            If control.Name = "gb_listado_isos" Then
                gb_listado_isos = control
                Exit For
            End If
        Next

        Dim tlp_isos As New TableLayoutPanel

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_listado_isos)
            If control.Name = "tlp_isos" Then
                tlp_isos = control


                Exit For
            End If
        Next


        Dim isometrico_id As Integer = -1
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_isos)
            Dim boton_iso_tomador As New Button
            boton_iso_tomador = control
            If boton_iso_tomador.Tag = 1 Then
                isometrico_id = funciones.id_dato(boton_iso_tomador.Text)
                Exit For
            End If
        Next

        If tipificado_tarea_id > 0 And isometrico_id > 0 Then


            ' This is a soft delete: it stamps the deleting user and the database's Now() instead
            ' of removing the row. Every row for that task and isometric pair is marked, and the
            ' ids are joined into the SQL text.
            If funciones.ejecutar_update("UPDATE DodoM_tipificado_tareas_iso SET e_eliminar = " & _auth_id & ",
f_eliminar = Now() WHERE id_tipificado_tarea = " & tipificado_tarea_id & " AND id_isometrico = " & isometrico_id & ";") <> -1 Then
                MsgBox("Se ha desvinculado la tarea con el isométrico seleccionado")
            End If
        Else
            MsgBox("No se ha vincula la tarea con el isométrico seleccionado, revise los datos introducidos")
        End If

    End Sub

    ''' <summary>
    ''' Runs when a task button is clicked. It rebuilds "Isométricos Tarea" for that task, with a
    ''' top strip of select-all and select-none buttons above a scrollable list of isometric
    ''' buttons.
    ''' </summary>
    Private Sub boton_ver_isometricos_tareas(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_botones_todos_ninguno As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)


        'boton que seleccionamos
        Dim boton_tarea As New Button
        boton_tarea = sender


        Dim gb_multifuncional As New GroupBox
        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If control.Name = "gb_multifuncional" Then
                gb_multifuncional = control
                Exit For
            End If
        Next

        Dim tlp_tareas_equipos As New TableLayoutPanel
        Dim gb_listado_isos As New GroupBox

        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If control.Name = "tlp_tareas_equipo" Then
                tlp_tareas_equipos = control
                Exit For
            End If
        Next

        For Each control As Control In funciones.ObtenerControles(Of GroupBox)(tlp_tareas_equipos)
            If control.Name = "gb_listado_isos" Then
                gb_listado_isos = control
                ' Any earlier isometric list is removed and disposed before querying, so an empty
                ' result leaves the area blank.
                tlp_tareas_equipos.Controls.Remove(gb_listado_isos)
                gb_listado_isos.Dispose()
                Exit For
            End If
        Next

        ' el valor de la id de la tarea
        Dim id_tareas_dato As String = funciones.id_dato(boton_tarea.Text)

        Dim datatable_vista_tlp_isos As New DataTable
        datatable_vista_tlp_isos = funciones.Consulta_datatable(funciones.consulta_isometricos_por_tarea(id_tareas_dato))


        If datatable_vista_tlp_isos.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim tlp_divisor As New TableLayoutPanel
        tlp_divisor.Location = New Point(1, 1)
        tlp_divisor.Name = "tlp_divisor"
        tlp_divisor.ColumnCount = 1
        ' Row 0 is a fixed 25 px strip for the buttons from crear_tlp_botones_todos_ninguno. Row 1
        ' takes 100 percent of what remains, for the isometric list.
        tlp_divisor.RowCount = 2
        tlp_divisor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_divisor.AutoSize = AutoSize
        tlp_divisor.Tag = ""

        'columnas con tamaño predefinido
        For i = 0 To tlp_divisor.ColumnCount - 1
            tlp_divisor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_divisor.ColumnCount))
        Next
        For i = 0 To tlp_divisor.RowCount - 1
            If i = 0 Then
                tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
            Else
                tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            End If

        Next

        tlp_divisor.AutoScroll = True
        tlp_divisor.Dock = DockStyle.Fill


        Dim filas As Integer = 3
        If datatable_vista_tlp_isos.Rows.Count >= 3 Then filas = datatable_vista_tlp_isos.Rows.Count
        Dim lista_id_marcados As New List(Of String)
        'creamos el tlp
        Dim tlp_isos As New TableLayoutPanel
        tlp_isos = funciones.crear_tlp(1, filas + 1, "tlp_isos", 1)

        If datatable_vista_tlp_isos.Rows.Count <> 0 Then
            For Each fila In datatable_vista_tlp_isos.Rows

                Dim indice As Integer = datatable_vista_tlp_isos.Rows.IndexOf(fila)
                Dim boton_iso As New Button
                ' The caption "(id) cod_isometrico" is what boton_desvincular_tarea_iso parses to
                ' get the isometric id. These buttons use seleccionar_boton rather than
                ' seleccionar_boton_unico.
                boton_iso = funciones.crear_cuadro_herramienta(FormBorderStyle.FixedToolWindow, "bt_" & fila("id_isometrico"), "(" & fila("id_isometrico") & ") " & fila("cod_isometrico"), 0, 1)
                AddHandler boton_iso.Click, AddressOf seleccionar_boton

                tlp_isos.Controls.Add(boton_iso, 0, indice)

                lista_id_marcados.Add(fila("id_isometrico"))


            Next

        End If


        tlp_isos.RowStyles.Clear()
        For i = 0 To tlp_isos.RowCount - 1
            ' This uses the same sizing rule as the task list: height divided by row count, with a
            ' floor of 30 px.
            Dim alto_constante As Integer = tlp_isos.Height / tlp_isos.RowCount
            If alto_constante < 30 Then alto_constante = 30
            tlp_isos.RowStyles.Add(New RowStyle(SizeType.Absolute, alto_constante))
        Next

        tlp_isos.AutoScroll = True

        Dim tlp_botones As New TableLayoutPanel
        tlp_botones = funciones_botones_todos_ninguno.crear_tlp_botones_todos_ninguno()
        tlp_botones.Dock = DockStyle.Fill
        tlp_divisor.Controls.Add(tlp_botones, 0, 0)
        tlp_divisor.Controls.Add(tlp_isos, 0, 1)


        gb_listado_isos = funciones.crear_groupbox_generico("gb_listado_isos", "Isométricos Tarea", 1)
        gb_listado_isos.Controls.Add(tlp_divisor)
        ' The list is placed at column 4, row 2 and spans 3 columns, beside the task list that
        ' fills columns 0 to 3.
        tlp_tareas_equipos.Controls.Add(gb_listado_isos, 4, 2)
        tlp_tareas_equipos.SetColumnSpan(gb_listado_isos, 3)
        tlp_tareas_equipos.SetRowSpan(gb_listado_isos, 6)
    End Sub


End Class
