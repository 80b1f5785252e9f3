''' <summary>
''' A form that copies the active joints of one isometric drawing onto another drawing that must
''' have no joints. On load it puts two lookup panels in the origin and destination group boxes.
''' Pressing Enter in the origin text box, or leaving the origin list box, loads the origin's joints
''' into a grid in gb_datos_origen. The clone button reads that grid's table back and checks the
''' destination. It then inserts new joints, their initial states and their characteristics, in that
''' order, each batch keyed by the joint ids returned from the first insert, so the origin grid must
''' be loaded before cloning.
''' </summary>
Public Class Clonar_isometrico
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public id_isometrico As Integer
    Public id_union As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Dim bt_seleccionados As New List(Of String)
    Dim ultimo_seleccionado As Integer
    Dim hsh_elemento As New Hashtable()
    ''' <summary>
    ''' Maps a TextBox to the Action that TextBox_EnterPressed runs when Enter is pressed in it; a
    ''' TextBox with no entry does nothing there.
    ''' </summary>
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)
    ''' <summary>
    ''' Same lookup for ListBox_leavePressed, keyed by the ListBox that lost focus.
    ''' </summary>
    Private ListBoxLeaveActions As New Dictionary(Of ListBox, Action)

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Stores the values passed on to every Funciones and Funciones_crear_tlp helper the form
    ''' creates; the parameterless constructor leaves them unset.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente

    End Sub
    'eventos para llenar datos automaticamente
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        ' Agregas el manejador de eventos
        AddHandler tb.KeyDown, Sub(sender, e)
                                   ' Only Enter triggers the action. Suppressing the key press
                                   ' stops the beep, and the original sender is passed through so
                                   ' the action can find its TextBox. Each call adds another
                                   ' handler, so registering the same TextBox twice runs the
                                   ' action twice.
                                   If e.KeyCode = Keys.Enter Then
                                       ' Evitar el sonido de ding
                                       e.SuppressKeyPress = True
                                       ' Invocar la acción
                                       accion(sender, e)

                                   End If

                               End Sub
    End Sub


    ''' <summary>
    ''' Second KeyDown handler on the same TextBox. It runs the parameterless Action stored for the
    ''' sender in TextBoxEnterActions, if one is there.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        ' Instancias de tu clase Funciones y otras clases necesarias
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            ' Evitar el sonido de ding
            e.SuppressKeyPress = True

            ' Obtener el TextBox que originó el evento
            Dim tb As TextBox = DirectCast(sender, TextBox)

            ' Verificar si hay una acción asociada en el diccionario
            If TextBoxEnterActions.ContainsKey(tb) Then
                ' Invocar la acción asociada
                TextBoxEnterActions(tb).Invoke()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Unlike the TextBox version, this fires on every Leave, with no key filter.
    ''' </summary>
    Public Sub RegistrarListBox_leave(lbx As ListBox, accion As Action(Of Object, EventArgs))

        ' Agregas el manejador de eventos
        AddHandler lbx.Leave, Sub(sender, e)
                                  ' Invocar la acción
                                  accion(sender, e)

                              End Sub
    End Sub
    ''' <summary>
    ''' Runs the Action stored for the sender in ListBoxLeaveActions, if one is there.
    ''' </summary>
    Private Sub ListBox_leavePressed(sender As Object, e As System.EventArgs)
        ' Instancias de tu clase Funciones y otras clases necesarias
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Obtener el ListBox que originó el evento
        Dim lbx As ListBox = DirectCast(sender, ListBox)

        ' Verificar si hay una acción asociada en el diccionario
        If ListBoxLeaveActions.ContainsKey(lbx) Then
            ' Invocar la acción asociada
            ListBoxLeaveActions(lbx).Invoke()
        End If
    End Sub
    ''' <summary>
    ''' Builds both panels from the same fn.cargar_tlp_iso call, but wires events only on the origin
    ''' panel; the destination panel only gets a larger font.
    ''' </summary>
    Private Sub Clonar_isometrico_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fn_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim nombre_elemento As String = ""
        Dim accion As New Dictionary(Of String, [Delegate])
        Dim tlp_iso As New TableLayoutPanel
        tlp_iso = fn.cargar_tlp_iso()
        gb_isometrico_origen.Controls.Clear()
        gb_isometrico_origen.Controls.Add(tlp_iso)

        Dim tlp_iso1 As New TableLayoutPanel
        tlp_iso1 = fn.cargar_tlp_iso()
        gb_isometrico_destino.Controls.Clear()
        gb_isometrico_destino.Controls.Add(tlp_iso1)
        Dim lbx As New ListBox
        ' Exit For limits the wiring to the first ListBox that ObtenerControles returns. Leaving
        ' it reloads the origin grid.
        For Each lbx In fn.ObtenerControles(Of ListBox)(tlp_iso)
            lbx.AccessibleName = nombre_elemento
            lbx.Tag = accion
            RegistrarListBox_leave(lbx, AddressOf desglose_isometrico_origen1)
            AddHandler lbx.Leave, AddressOf ListBox_leavePressed
            Exit For
        Next

        Dim tb As New TextBox
        ' Only the first TextBox gets Enter handling; it is the text box that the ListBox handler
        ' and the clone button later read.
        For Each tb In fn.ObtenerControles(Of TextBox)(tlp_iso)
            tb.Font = New Font("Arial", 16)
            tb.AccessibleName = nombre_elemento
            tb.Tag = accion
            RegistrarTextBox(tb, AddressOf desglose_isometrico_origen)
            AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed
            Exit For
        Next
        Dim tb1 As New TextBox
        ' Only the destination's first TextBox is restyled. Its text is the destination id that
        ' bt_clonar_Click reads.
        For Each tb1 In fn.ObtenerControles(Of TextBox)(tlp_iso1)
            tb1.Font = New Font("Arial", 16)
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Builds the grid of the drawing's active joints. The characteristics join filters f_eliminar
    ''' in its ON clause, so a joint without active characteristics still appears, with DBNull in
    ''' the id_ columns. If a joint has several active characteristics rows, it appears once, with
    ''' the latest. The id_ aliases are the names the clone reads back, so renaming them breaks cloning.
    ''' </summary>
    Public Function crear_datagridview_origen(id_isometrico As Integer) As DataGridView
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fn_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dt As New DataTable
        ' The drawing id is concatenated into the SQL as a number. Joints with f_eliminar or
        ' f_anular set are left out, so they are never cloned.
        dt = fn.Consulta_datatable("SELECT 
u.cod_union
, g.diametro as id_diametro
, g.tipo_union as id_tipo_union
, g.zona_trabajo as id_ubicacion
, g.`schedule` as id_schedule
, g.rating as id_rating
, g.material as id_material
, g.union_critica as id_union_critica
, g.tipo_conexion as id_tipo_conexion_union
, g.num_pernos as id_n_pernos
, g.unidad_medida as id_unidad_media
, g.cod_especificacion as id_especificacion
, g.Preciario as id_preciario

, d.diametro_pulgadas
, t.tipo_union
, z.cod_ubicacion
, s.`schedule`
, r.rating
, m.material
, uc.union_critica
, tc.tipo_conexion_union
, n.cod_n_pernos
, g.peso
, um.unidad_medida
, ep.cod_especificacion
, p.linea

FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL 
and g.id_datos_caracteristicas_union = (SELECT MAX(g0.id_datos_caracteristicas_union) FROM gstpr_wm_datos_caracteristicas_union_generales as g0 WHERE g0.id_union=u.id_union and g0.f_eliminar IS NULL)
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_wm_ubicacion as z on z.id_ubicacion=g.zona_trabajo
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.`schedule`
LEFT JOIN gstpr_iso_rating as r on r.id_rating=g.rating
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
LEFT JOIN gstpr_iso_union_critica as uc on uc.id_union_critica=g.union_critica
LEFT JOIN gstpr_iso_tipo_conexion_union as tc on tc.id_tipo_conexion_union=g.tipo_conexion
LEFT JOIN gstpr_wm_numero_pernos as n on n.id_n_pernos=g.num_pernos
LEFT JOIN gstpr_wm_unidades_medida as um on um.id_unidad_media=g.unidad_medida
LEFT JOIN gstpr_wm_uniones_especificacion as ep on ep.id_especificacion=g.cod_especificacion
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=g.Preciario
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND u.id_isometrico = " & id_isometrico & ";")
        Dim dgv As New DataGridView
        ' bt_clonar_Click reads this grid's DataSource back as a BindingSource whose DataSource is
        ' the table, so the source rows it clones are exactly the rows shown here.
        dgv = fn.crear_datagridview(dt, "dtg_datos_origen", 38, "1")
        Return dgv

    End Function
    ''' <summary>
    ''' Enter handler for the origin TextBox. It turns the typed text into an id with fn.id_dato,
    ''' then replaces the contents of gb_datos_origen with a fresh grid for that drawing.
    ''' </summary>
    Private Async Sub desglose_isometrico_origen(sender As Object, e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ft As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tb_iso As New TextBox
        tb_iso = DirectCast(sender, TextBox)
        Dim val_isometrico As String = fn.id_dato(tb_iso.Text)
        Dim dgv As New DataGridView
        For Each i In gb_datos_origen.Controls
            gb_datos_origen.Controls.Remove(i)
        Next
        dgv = crear_datagridview_origen(val_isometrico)

        Me.gb_datos_origen.Controls.Add(dgv)
    End Sub
    ''' <summary>
    ''' Leave handler for the origin ListBox. It takes the first TextBox in the ListBox's parent
    ''' panel as the drawing field, then reloads the grid like the Enter handler.
    ''' </summary>
    Private Async Sub desglose_isometrico_origen1(sender As Object, e As EventArgs)
        ' Any exception ends the handler without a message, so a bad id leaves no grid or the
        ' previous one.
        Try
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim lbx As New ListBox
            lbx = DirectCast(sender, ListBox)
            Dim tb_iso As New TextBox
            For Each tb_iso In fn.ObtenerControles(Of TextBox)(lbx.Parent)
                Exit For
            Next
            'obtener val del txt_isometrico
            Dim val_isometrico As String = fn.id_dato(tb_iso.Text)
            For Each i In gb_datos_origen.Controls
                gb_datos_origen.Controls.Remove(i)
            Next
            Dim dgv As New DataGridView
            dgv = crear_datagridview_origen(val_isometrico)

            Me.gb_datos_origen.Controls.Add(dgv)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clones the loaded origin rows into the destination drawing typed in the destination panel.
    ''' Any failure along the way is reported in one message box.
    ''' </summary>
    Private Async Sub bt_clonar_Click(sender As Object, e As EventArgs) Handles bt_clonar.Click
        Try
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim ft As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
            Dim n_isometrico_d As Integer

            Dim tlp_iso_d As New TableLayoutPanel
            Dim tb_iso_d As New TextBox
            ' The destination id is the text of the first TextBox in the first TableLayoutPanel of
            ' gb_isometrico_destino.
            For Each tlp_iso_d In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometrico_destino)
                Exit For
            Next
            For Each tb_iso_d In fn.ObtenerControles(Of TextBox)(tlp_iso_d)
                Exit For
            Next

            n_isometrico_d = fn.id_dato(tb_iso_d.Text)

            Dim isometrico_vacio As Boolean = True

            'verificar que el destino no tiene uniones
            Dim n_cuenta As New DataTable
            ' Counts only joints whose f_eliminar is null, so a destination holding only deleted
            ' joints still counts as empty.
            n_cuenta = fn.Consulta_datatable("SELECT count(id_union) as cuenta FROM gstpr_wm_uniones WHERE f_eliminar IS NULL 
AND id_isometrico = " & n_isometrico_d & ";")

            For Each row In n_cuenta.Rows
                ' The flag is cleared only when the count is 0. For example, a count of 3 keeps it
                ' True and cancels the clone; a count of 0 lets the clone go on.
                If row("cuenta") = 0 Then
                    isometrico_vacio = False
                End If
            Next
            If isometrico_vacio Then
                MsgBox("El isometrico de destino no puede tener uniones. Proceso cancelado")
                Exit Sub
            End If
            Dim dt_tabla_origen As New DataTable
            Dim dgv_origen As New DataGridView
            ' If no grid was loaded, dgv_origen stays a new grid with no DataSource. bs is then
            ' Nothing, and reading bs.DataSource throws, which is reported by the Catch.
            For Each ct In fn.ObtenerControles(Of DataGridView)(gb_datos_origen)
                If TypeOf ct Is DataGridView Then
                    dgv_origen = DirectCast(ct, DataGridView)
                    Exit For
                End If
            Next
            Dim bs As BindingSource = dgv_origen.DataSource
            dt_tabla_origen = bs.DataSource



            'crear nuevas uniones con cod_union de la tabla de origen 
            Dim lista_insert_union As New List(Of Hashtable)
            ' One new joint per source row. Only cod_union is copied; the destination id and the
            ' creator fields are set here.
            For Each row In dt_tabla_origen.Rows
                Dim hsh_union_origen = New Hashtable From {
        {"cod_union", row("cod_union")},
        {"id_isometrico", n_isometrico_d},
        {"e_crear", _auth_id},
        {"f_crear", Now}
    }
                lista_insert_union.Add(hsh_union_origen)
            Next

            Dim dt_union_res As New DataTable
            Dim dt_union_err As New DataTable
            If lista_insert_union.Count > 0 Then
                ' dt_union_err collects error rows from this call and the two later inserts.
                dt_union_res = Await fn.returning_update_multiple(lista_insert_union, "gstpr_wm_uniones", "id_union", dt_union_err, "bt_clonar_Click")
            End If
            ''crear nuevas estados_union 
            Dim lista_ids_union As New List(Of String)
            ' The first column of each returned row is taken as a new id_union, stored as a
            ' string. Matching below relies on these rows coming back in the same order as
            ' lista_insert_union.
            For Each row In dt_union_res.Rows
                lista_ids_union.Add(row(0))
            Next
            Dim lista_insert_estado_union As New List(Of Hashtable)
            ' Every new joint starts with state 1 for activo, ensayo and fabricacion, each stamped
            ' with the current time.
            For Each id_union In lista_ids_union
                Dim hsh_estado_union = New Hashtable From {
        {"id_union", id_union},
        {"id_estado_activo", 1},
        {"f_estado_activo", Now},
        {"id_estado_ensayo", 1},
        {"f_estado_ensayo", Now},
        {"id_estado_fabricacion", 1},
        {"f_estado_fabricacion", Now},
        {"e_crear", _auth_id},
        {"f_crear", Now}
    }
                lista_insert_estado_union.Add(hsh_estado_union)
            Next

            Dim dt_estado_union_res As New DataTable

            If lista_insert_estado_union.Count > 0 Then
                ' If no joints were returned, this list is empty and no states are inserted.
                dt_estado_union_res = Await fn.returning_update_multiple(lista_insert_estado_union, "gstpr_wm_datos_estados_union", "id_estado_union", dt_union_err, "bt_clonar_Click")
            End If
            'actualizar tabla destino

            Dim consul As New DataTable()
            ' This re-reads the destination joints. Each new joint takes the characteristics of
            ' the source row at its own position in lista_ids_union, so deleted joints in the
            ' destination, which are not in that list, get none.
            consul = fn.Consulta_datatable("SELECT id_union, cod_union, id_isometrico FROM gstpr_wm_uniones 
WHERE id_isometrico = " & n_isometrico_d & ";")

            Dim lista_insert_union_caracterizacion As New List(Of Hashtable)

            ' Nested scan over destination joints and source rows. A destination id missing from
            ' lista_ids_union has IndexOf -1, which never equals a row index of 0 or more, so it
            ' gets no characteristics.
            For Each r4 In consul.Rows
                For Each r2 In dt_tabla_origen.Rows
                    ' Joints are matched by position, not by cod_union, so two source rows that
                    ' share a code still give one characteristic insert each.
                    If lista_ids_union.IndexOf(r4("id_union").ToString) = dt_tabla_origen.Rows.IndexOf(r2) Then
                        ' Example: with lista_ids_union = {"501","502"}, joint 501 takes source
                        ' row 0 and joint 502 takes row 1. The id_ aliases from the origin query
                        ' are mapped back to the table's own column names.
                        Dim hsh_union_c = New Hashtable
                        hsh_union_c.Add("id_union", r4("id_union"))
                        ' A DBNull source value is passed as the text "Null" rather than as
                        ' DBNull.
                        hsh_union_c.Add("diametro", IIf(IsDBNull(r2("id_diametro")), "Null", r2("id_diametro")))
                        hsh_union_c.Add("tipo_union", IIf(IsDBNull(r2("id_tipo_union")), "Null", r2("id_tipo_union")))
                        hsh_union_c.Add("zona_trabajo", IIf(IsDBNull(r2("id_ubicacion")), "Null", r2("id_ubicacion")))
                        hsh_union_c.Add("schedule", IIf(IsDBNull(r2("id_schedule")), "Null", r2("id_schedule")))
                        hsh_union_c.Add("rating", IIf(IsDBNull(r2("id_rating")), "Null", r2("id_rating")))
                        hsh_union_c.Add("material", IIf(IsDBNull(r2("id_material")), "Null", r2("id_material")))
                        hsh_union_c.Add("union_critica", IIf(IsDBNull(r2("id_union_critica")), "Null", r2("id_union_critica")))
                        hsh_union_c.Add("tipo_conexion", IIf(IsDBNull(r2("id_tipo_conexion_union")), "Null", r2("id_tipo_conexion_union")))
                        hsh_union_c.Add("num_pernos", IIf(IsDBNull(r2("id_n_pernos")), "Null", r2("id_n_pernos")))
                        ' peso has no id_ alias in the origin query, so it is read under its own
                        ' name.
                        hsh_union_c.Add("peso", IIf(IsDBNull(r2("peso")), "Null", r2("peso")))
                        hsh_union_c.Add("unidad_medida", IIf(IsDBNull(r2("id_unidad_media")), "Null", r2("id_unidad_media")))
                        hsh_union_c.Add("cod_especificacion", IIf(IsDBNull(r2("id_especificacion")), "Null", r2("id_especificacion")))
                        hsh_union_c.Add("Preciario", IIf(IsDBNull(r2("id_preciario")), "Null", r2("id_preciario")))
                        hsh_union_c.Add("e_crear", _auth_id)
                        hsh_union_c.Add("f_crear", Now)
                        lista_insert_union_caracterizacion.Add(hsh_union_c)
                    End If
                Next
            Next
            Dim dt_con_union_res1 As New DataTable
            ' Skipped when nothing matched, for example when the origin grid was empty.
            If lista_insert_union_caracterizacion.Count > 0 Then
                Dim dt_con_union_res As New DataTable
                dt_con_union_res = Await fn.returning_update_multiple(lista_insert_union_caracterizacion, "gstpr_wm_datos_caracteristicas_union_generales", "id_datos_caracteristicas_union", dt_union_err, "bt_clonar_Click")
            End If




            ' Shown even when no rows were inserted, so it does not prove that anything was
            ' cloned.
            MsgBox("Proceso realizado")
        Catch ex As Exception
            MsgBox("Se ha producido un error durante el proceso: " & ex.Message)
        End Try



    End Sub
End Class
