' Builds one production template per work order from committed quantities, keeps tagged scrolling
' panels aligned, and saves the estimated and committed quantities typed into a work order's line
' grid. The save handlers find the grid from the order id held in the parent group box's Tag and
' read one text box per row. They match each line with the non-deleted rows stored for that order
' and split the differences into insert, update and soft-delete batches. When any batch is written
' they reload the order named in tb_ot. Every handler builds its own Funciones helper from the
' form's _asunto, _auth_id and _id_cliente and runs its queries and writes through it.
Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rows are read in cod_ot order and gathered while id_ot stays the same. Each finished group
    ''' goes to Formatos_Excel.generar_pdf_plantillas with the header fields of that order.
    ''' </summary>
    Private Sub generar_plantilla_produccion(sender As Object, e As EventArgs)
        Dim fui As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim formatos As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim bt_sender As New Button
        bt_sender = sender
        crear_directorio("C:\Solvirel_dodom\Control_Economico\Plantillas_Produccion")
        Dim dt As New DataTable
        ' The HAVING clause keeps only groups whose c_comprometido is above zero. The filter on
        ' p.id_asunto also drops committed rows without a matching preciario, whose p columns are
        ' NULL after the LEFT JOIN. cantidad comes back as an empty column and is not read below.
        dt = fui.Consulta_datatable("SELECT 
c.id_ot,
a.asunto,
o.cod_ot,
d.descripcion as descripcion_ot,
p.linea,
p.descripcion,
c.c_comprometido,
o.ot_tnp,
'' as cantidad
FROM DodoM_norravex_ce_comprometido as c
LEFT JOIN gstpr_prod_preciario as p ON p.id_preciario=c.id_preciario
LEFT JOIN asuntos as a ON a.id_asunto=p.id_asunto
LEFT JOIN DodoM_ots as o ON o.id_ot=c.id_ot
LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=o.id_ot and d.f_eliminar IS NULL
WHERE p.id_asunto = " & _asunto & " GROUP BY c.id_ot, p.linea HAVING c.c_comprometido > 0
ORDER BY cod_ot ASC;")
        ' -1 means no work order has been read yet, so the first row neither flushes an empty
        ' group nor matches a real id_ot.
        Dim dt_ot_anterior As Integer = -1
        Dim hs_datos_pedidos_ot_anterior As New Hashtable
        Dim lista_pedido As New List(Of Hashtable)
        ' Only consecutive rows are joined: with id_ot values 7, 7, 9, the first call is made when
        ' the 9 row arrives, passing two lines for order 7, and order 9 is sent after the loop. An
        ' id_ot that came back after a different one would get a second, separate call.
        For Each item In dt.Rows
            Dim hs_datos_pedidos_ot As New Hashtable
            hs_datos_pedidos_ot.Add("cod_ot", item("cod_ot"))
            hs_datos_pedidos_ot.Add("asunto", item("asunto"))
            hs_datos_pedidos_ot.Add("ot_tnp", item("ot_tnp"))
            hs_datos_pedidos_ot.Add("descripcion_ot", item("descripcion_ot"))
            Dim hs_datos_pedidos As New Hashtable

            Dim dt_ot As Integer = item("id_ot")
            If dt_ot = dt_ot_anterior Then
                hs_datos_pedidos.Add("linea", item("linea"))
                hs_datos_pedidos.Add("descripcion", item("descripcion"))
                lista_pedido.Add(hs_datos_pedidos)
            Else
                If dt_ot_anterior <> -1 Then
                    ' The previous order is flushed before the current row's line is added, and a
                    ' fresh list is made so the list just passed is not changed afterwards.
                    formatos.generar_pdf_plantillas(hs_datos_pedidos_ot_anterior, lista_pedido)
                    lista_pedido = Nothing
                    lista_pedido = New List(Of Hashtable)
                End If
                hs_datos_pedidos.Add("linea", item("linea"))
                hs_datos_pedidos.Add("descripcion", item("descripcion"))
                lista_pedido.Add(hs_datos_pedidos)
            End If
            dt_ot_anterior = dt_ot
            ' The header sent with a group is the one from its last row, kept here before the next
            ' row can trigger the flush.
            hs_datos_pedidos_ot_anterior = hs_datos_pedidos_ot
        Next
        ' Sends the last group, which no later row can flush; when the query returns no rows,
        ' nothing is generated.
        If dt_ot_anterior <> -1 Then
            formatos.generar_pdf_plantillas(hs_datos_pedidos_ot_anterior, lista_pedido)
        End If
    End Sub

    ''' <summary>
    ''' Copies the scrolled panel's vertical position to every TableLayoutPanel on the form whose
    ''' Tag is "scroll", the sender included, so the tagged panels move together.
    ''' </summary>
    Private Sub mover_scroll_tlp(sender As Object, e As ScrollEventArgs)
        Dim fui As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_sender As New TableLayoutPanel
        tlp_sender = sender
        For Each control_tlp As Control In fui.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            tlp = control_tlp
            If control_tlp.Tag = "scroll" Then
                tlp.VerticalScroll.Value = tlp_sender.VerticalScroll.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same synchronisation as mover_scroll_tlp, for mouse-wheel events, using the sender's
    ''' position at the moment the handler runs.
    ''' </summary>
    Private Sub mover_scroll_tlp_mousewheel(sender As Object, e As MouseEventArgs)
        Dim fui As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_sender As New TableLayoutPanel
        tlp_sender = sender
        For Each control_tlp As Control In fui.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            tlp = control_tlp
            If control_tlp.Tag = "scroll" Then
                tlp.VerticalScroll.Value = tlp_sender.VerticalScroll.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the estimated quantities of one work order from column 0 of its line grid against the
    ''' stored rows of DodoM_norravex_ce_estimado, then writes the queued changes in batches and
    ''' reloads the order.
    ''' </summary>
    Private Sub guardar_estimado(sender As Object, e As EventArgs)
        Dim fui As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_sender As New Button
        bt_sender = sender
        Dim gb_padre As New GroupBox
        gb_padre = fui.gb_padre(bt_sender)
        ' The order id is the Tag of the button's parent group box, which must hold an integer or
        ' Integer.Parse throws.
        Dim id_ot As Integer = Integer.Parse(gb_padre.Tag)
        Dim gb_lineas As New GroupBox
        For Each gb As Control In fui.ObtenerControles(Of GroupBox)(Me)
            If gb.Name = "gb_lineas_ot_" & id_ot Then
                gb_lineas = gb
                Exit For
            End If
        Next
        ' The grid is found by name: group box gb_lineas_ot_<id>, then panel tlp_lineas_ot_<id>
        ' inside it. If the panel is not found, the new empty panel has RowCount 0 and no line is
        ' read.
        Dim tlp_lineas_ot As New TableLayoutPanel
        For Each tlp As Control In fui.ObtenerControles(Of TableLayoutPanel)(gb_lineas)
            If tlp.Name = "tlp_lineas_ot_" & id_ot Then
                tlp_lineas_ot = tlp
                Exit For
            End If
        Next
        Dim hs_c_estimado_nuevo As New Hashtable
        Dim lista_lineas_visibles As New List(Of String)
        ' The last two grid rows are never read, and rows whose first cell is empty are skipped.
        For x = 0 To tlp_lineas_ot.RowCount - 3
            If Not IsNothing(tlp_lineas_ot.GetControlFromPosition(0, x)) Then
                Dim tb_estimado As New TextBox
                tb_estimado = tlp_lineas_ot.GetControlFromPosition(0, x)
                ' The preciario id is the fourth underscore-separated part of the text box name,
                ' so a name such as a_b_c_42 gives 42. A name with fewer parts throws.
                Dim cod_preciario As Integer = tb_estimado.Name.Split("_")(3)
                ' A dot is turned into a comma before parsing, so under a culture with a comma
                ' decimal separator 12.5 is read as twelve and a half. Non-numeric text becomes 0.
                Dim c_estimado_nuevo As Decimal = If(IsNumeric(tb_estimado.Text.Replace(".", ",")), Decimal.Parse(tb_estimado.Text.Replace(".", ",")), 0D)
                ' Only positive quantities count as present in the view. A shown line left blank
                ' or at zero is visited too, so its stored estimate is deleted; text that does not
                ' parse leaves the stored line as it is.
                If c_estimado_nuevo > 0 Then
                    hs_c_estimado_nuevo.Add(cod_preciario, c_estimado_nuevo)
                End If
                If tb_estimado.Text.Trim = "" OrElse IsNumeric(tb_estimado.Text.Replace(".", ",")) Then
                    lista_lineas_visibles.Add(cod_preciario)
                End If
            End If
        Next
        Dim dt_estimado_existente As New DataTable
        ' Only rows with f_eliminar NULL are compared, so a line whose estimate was soft-deleted
        ' gets a new row inserted.
        dt_estimado_existente = fui.Consulta_datatable("SELECT id_norravex_ce_estimado, id_preciario, c_estimado FROM DodoM_norravex_ce_estimado WHERE f_eliminar IS NULL and id_ot = " & id_ot)
        'variables
        Dim lista_insert As New List(Of Hashtable)
        Dim lista_update As New List(Of Hashtable)
        Dim lista_delete As New List(Of Hashtable)
        ' Only lines collected from the grid are examined; stored estimates for lines not in that
        ' list stay untouched.
        For Each cod_preciario_linea In lista_lineas_visibles
            Dim hs_detalle_lote_individual As New Hashtable
            Dim preciario_en_tabla As Boolean = False
            Dim preciario_en_vista As Boolean = False
            Dim c_estimado_tabla As Decimal
            Dim c_estimado_vista As Decimal
            Dim id_estimado_tabla As Integer = -1
            Dim cod_preciario As Integer = cod_preciario_linea
            For Each row In dt_estimado_existente.Rows
                If cod_preciario_linea = row("id_preciario") Then
                    preciario_en_tabla = True
                    id_estimado_tabla = row("id_norravex_ce_estimado")
                    c_estimado_tabla = row("c_estimado")
                    Exit For
                End If
            Next
            For Each entrada As DictionaryEntry In hs_c_estimado_nuevo
                If entrada.Key = cod_preciario_linea Then
                    preciario_en_vista = True
                    c_estimado_vista = entrada.Value
                    Exit For
                End If
            Next
            'condiciones
            If preciario_en_tabla Then 'existe en la tabla
                ' A stored line with a positive new value is updated in place. A stored line with
                ' no value from the view, such as a cleared or zero box, is queued for deletion
                ' with e_eliminar and f_eliminar. A line found in neither place gets no action.
                If preciario_en_vista AndAlso c_estimado_vista <> 0 Then
                    'update
                    hs_detalle_lote_individual.Add("id_norravex_ce_estimado", id_estimado_tabla)
                    hs_detalle_lote_individual.Add("c_estimado", c_estimado_vista)
                    hs_detalle_lote_individual.Add("e_crear", _auth_id)
                    hs_detalle_lote_individual.Add("f_crear", Now)
                    lista_update.Add(hs_detalle_lote_individual)
                Else
                    'delete
                    hs_detalle_lote_individual.Add("id_norravex_ce_estimado", id_estimado_tabla)
                    hs_detalle_lote_individual.Add("e_eliminar", _auth_id)
                    hs_detalle_lote_individual.Add("f_eliminar", Now)
                    lista_delete.Add(hs_detalle_lote_individual)
                End If
            ElseIf preciario_en_tabla = False And preciario_en_vista = True Then
                'insert
                hs_detalle_lote_individual.Add("id_ot", id_ot)
                ' Only lines with no stored row but a positive value are inserted, so a blank box
                ' on a new line writes nothing.
                hs_detalle_lote_individual.Add("id_preciario", cod_preciario_linea)
                hs_detalle_lote_individual.Add("c_estimado", c_estimado_vista)
                hs_detalle_lote_individual.Add("e_crear", _auth_id)
                hs_detalle_lote_individual.Add("f_crear", Now)
                lista_insert.Add(hs_detalle_lote_individual)
            End If
        Next
        ' Actualizar base de datos 
        Dim do_update As Boolean
        do_update = False
        ' Batches run in update, delete, insert order, each only when its list has entries;
        ' do_update records whether any change was sent.
        If lista_update.Count <> 0 Then
            fui.update_insert_select_multiple_tabla(lista_update, "DodoM_norravex_ce_estimado", "id_norravex_ce_estimado")
            do_update = True
        End If
        If lista_delete.Count <> 0 Then
            Dim dt_filler As New DataTable
            ' Queued deletions carry only the id and the e_eliminar and f_eliminar values. Once
            ' f_eliminar is stored, the row drops out of the f_eliminar IS NULL query above.
            fui.update_multiple_tabla(lista_delete, "DodoM_norravex_ce_estimado", "id_norravex_ce_estimado", dt_filler)
            do_update = True
        End If
        If lista_insert.Count <> 0 Then
            fui.insert_multiple_tabla(lista_insert, "DodoM_norravex_ce_estimado")
            do_update = True
        End If
        'actualizar vista
        If do_update Then
            Dim tb_ot As New TextBox
            For Each control_loco As Control In fui.ObtenerControles(Of TextBox)(gb_ots)
                If control_loco.Name = "tb_ot" Then
                    tb_ot = control_loco
                    ' The order named in tb_ot is reloaded through seleccionar_ot_funcion after
                    ' the UI thread is blocked for two seconds. Each text box named tb_ot inside
                    ' gb_ots causes its own pause and reload.
                    System.Threading.Thread.Sleep(2000)
                    seleccionar_ot_funcion(fui.id_dato(tb_ot.Text))
                End If
            Next
            ' The confirmation and the focus change happen only when something was written.
            MsgBox("todo OK")
            tb_ot.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Saves committed quantities of one work order from column 2 of the grid, and the mouse button
    ''' picks the action. A left click inserts or updates lines with positive values. A right click
    ''' offers stored lines for deletion one at a time. Other buttons change nothing.
    ''' </summary>
    Private Sub guardar_comprometido(sender As Object, e As MouseEventArgs)
        Dim fui As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_sender As New Button
        bt_sender = sender
        Dim gb_padre As New GroupBox
        gb_padre = fui.gb_padre(bt_sender)
        Dim id_ot As Integer = Integer.Parse(gb_padre.Tag)
        Dim gb_lineas As New GroupBox
        For Each gb As Control In fui.ObtenerControles(Of GroupBox)(Me)
            If gb.Name = "gb_lineas_ot_" & id_ot Then
                gb_lineas = gb
                Exit For
            End If
        Next
        Dim tlp_lineas_ot As New TableLayoutPanel
        For Each tlp As Control In fui.ObtenerControles(Of TableLayoutPanel)(gb_lineas)
            If tlp.Name = "tlp_lineas_ot_" & id_ot Then
                tlp_lineas_ot = tlp
                Exit For
            End If
        Next
        Dim hs_c_comprometido_nuevo As New Hashtable
        Dim lista_lineas_visibles As New List(Of String)
        ' A row is used when column 0 holds a control, but the value comes from the text box in
        ' column 2 of that row. The last two rows are skipped, as in guardar_estimado.
        For x = 0 To tlp_lineas_ot.RowCount - 3
            If Not IsNothing(tlp_lineas_ot.GetControlFromPosition(0, x)) Then
                Dim tb_comprometido As New TextBox
                tb_comprometido = tlp_lineas_ot.GetControlFromPosition(2, x)
                Dim cod_preciario As Integer = tb_comprometido.Name.Split("_")(3)
                Dim c_comprometido_nuevo As Decimal = 0
                If tb_comprometido.Text.Contains(".") Then
                    ' A dot followed by at most two characters is taken as a decimal point, so
                    ' 3.50 becomes 3,50 and parses as three and a half. Text like 1.000, or text
                    ' with no dot, goes to CDec as typed under the current culture, so where a dot
                    ' groups thousands 1.000 gives 1000.
                    If tb_comprometido.Text.Split(".")(1).Length <= 2 Then
                        c_comprometido_nuevo = If(IsNumeric(tb_comprometido.Text.Replace(".", ",")), Decimal.Parse(tb_comprometido.Text.Replace(".", ",")), 0D)
                    Else
                        c_comprometido_nuevo = If(IsNumeric(tb_comprometido.Text), CDec(tb_comprometido.Text), 0D)
                    End If
                Else
                    c_comprometido_nuevo = If(IsNumeric(tb_comprometido.Text), CDec(tb_comprometido.Text), 0D)
                End If
                ' Only positive values enter the view set and the line list; a blank, zero or
                ' non-numeric box counts as a line not shown.
                If c_comprometido_nuevo > 0 Then
                    hs_c_comprometido_nuevo.Add(cod_preciario, c_comprometido_nuevo)
                    lista_lineas_visibles.Add(cod_preciario)
                End If

            End If
        Next
        Dim dt_comprometido_existente As New DataTable
        dt_comprometido_existente = fui.Consulta_datatable("SELECT id_norravex_ce_comprometido, id_preciario, c_comprometido FROM DodoM_norravex_ce_comprometido WHERE f_eliminar IS NULL and id_ot = " & id_ot)
        'variables
        Dim lista_insert As New List(Of Hashtable)
        Dim lista_update As New List(Of Hashtable)
        Dim lista_delete As New List(Of Hashtable)
        ' Every stored line is added to the list as well, so both buttons reach lines that have a
        ' stored row, whatever the grid shows.
        For Each row In dt_comprometido_existente.Rows
            If Not lista_lineas_visibles.Contains(row("id_preciario")) Then
                lista_lineas_visibles.Add(row("id_preciario"))
            End If
        Next
        For Each cod_preciario_linea In lista_lineas_visibles
            Dim hs_detalle_lote_individual As New Hashtable
            Dim preciario_en_tabla As Boolean = False
            Dim preciario_en_vista As Boolean = False
            Dim c_comprometido_tabla As Decimal
            Dim c_comprometido_vista As Decimal
            Dim id_comprometido_tabla As Integer = -1
            Dim cod_preciario As Integer = cod_preciario_linea
            For Each row In dt_comprometido_existente.Rows
                If cod_preciario_linea = row("id_preciario") Then
                    preciario_en_tabla = True
                    id_comprometido_tabla = row("id_norravex_ce_comprometido")
                    c_comprometido_tabla = row("c_comprometido")
                    Exit For
                End If
            Next
            For Each entrada As DictionaryEntry In hs_c_comprometido_nuevo
                If entrada.Key = cod_preciario_linea Then
                    preciario_en_vista = True
                    c_comprometido_vista = entrada.Value
                    Exit For
                End If
            Next
            'condiciones
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' A right click considers only lines with a stored row and asks about each in
                ' turn. Yes queues that line's deletion and ends the loop, so at most one line is
                ' deleted per click. No or Cancel moves on to the next line.
                If Not preciario_en_tabla Then Continue For
                Dim mensaje As MsgBoxResult
                mensaje = MsgBox("Quiere eliminar la linea visible " & cod_preciario, MsgBoxStyle.YesNoCancel)
                If mensaje = MsgBoxResult.Yes Then
                    'delete
                    hs_detalle_lote_individual.Add("id_norravex_ce_comprometido", id_comprometido_tabla)
                    hs_detalle_lote_individual.Add("e_eliminar", _auth_id)
                    hs_detalle_lote_individual.Add("f_eliminar", Now)
                    lista_delete.Add(hs_detalle_lote_individual)
                    Exit For
                Else
                    Continue For
                End If
            ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                ' A left click updates lines present in both places and inserts lines present only
                ' in the view. A stored line whose box is now empty or zero is left as it is,
                ' unlike in guardar_estimado.
                If preciario_en_tabla And preciario_en_vista Then 'existe en los dos sitios

                    hs_detalle_lote_individual.Add("id_norravex_ce_comprometido", id_comprometido_tabla)
                    hs_detalle_lote_individual.Add("c_comprometido", c_comprometido_vista)
                    hs_detalle_lote_individual.Add("e_crear", _auth_id)
                    hs_detalle_lote_individual.Add("f_crear", Now)
                    lista_update.Add(hs_detalle_lote_individual)

                ElseIf preciario_en_tabla = False And preciario_en_vista = True Then
                    'insert
                    hs_detalle_lote_individual.Add("id_ot", id_ot)
                    hs_detalle_lote_individual.Add("id_preciario", cod_preciario_linea)
                    hs_detalle_lote_individual.Add("c_comprometido", c_comprometido_vista)
                    hs_detalle_lote_individual.Add("e_crear", _auth_id)
                    hs_detalle_lote_individual.Add("f_crear", Now)
                    lista_insert.Add(hs_detalle_lote_individual)
                End If
            End If

        Next
        ' Actualizar base de datos 
        Dim do_update As Boolean
        do_update = False
        ' Writing and reloading follow the same steps and order as in guardar_estimado, against
        ' DodoM_norravex_ce_comprometido.
        If lista_update.Count <> 0 Then
            fui.update_insert_select_multiple_tabla(lista_update, "DodoM_norravex_ce_comprometido", "id_norravex_ce_comprometido")
            do_update = True
        End If
        If lista_delete.Count <> 0 Then
            Dim dt_filler As New DataTable
            fui.update_multiple_tabla(lista_delete, "DodoM_norravex_ce_comprometido", "id_norravex_ce_comprometido", dt_filler)
            do_update = True
        End If
        If lista_insert.Count <> 0 Then
            fui.insert_multiple_tabla(lista_insert, "DodoM_norravex_ce_comprometido")
            do_update = True
        End If
        'actualizar
        If do_update Then
            Dim tb_ot As New TextBox
            For Each control_loco As Control In fui.ObtenerControles(Of TextBox)(gb_ots)
                If control_loco.Name = "tb_ot" Then
                    tb_ot = control_loco
                    System.Threading.Thread.Sleep(2000)
                    seleccionar_ot_funcion(fui.id_dato(tb_ot.Text))
                End If
            Next
            MsgBox("todo OK")
            tb_ot.Focus()
        End If
    End Sub
End Class
