' Manages the unions of one isometric on a Windows Forms screen. It creates them one at a time or
' as a numbered range, soft-deletes or annuls them, renames one, and writes characteristic values,
' tramo or circuit, cut-union motives and copied characteristics to the selected unions; it also
' clears their welding-book and production flags. The load handler builds every panel. After that,
' selection lives only in the controls: union and characteristic-value buttons are marked with
' AccessibleDescription 1, while characteristic, location-type and location buttons are marked
' with Tag 1. Each action re-reads those marks, writes through the Funciones batch helpers and
' then rebuilds the data grid with llenar_gb_datos_uniones. _asunto, _auth_id, _id_cliente and
' id_isometrico must be set before the form loads, because most methods build their helpers and
' SQL from them.
Imports System.Security.Cryptography.X509Certificates
Imports JalnoVio.Conexion_inventor
Imports JalnoVio.TabRenderer
Imports JalnoVio.Funciones
Imports System.Deployment.Application

''' <summary>
''' Methods never keep references to the panels they build; they find them again inside the group
''' boxes by panel Tag ("LUPA", "BTT", "MAS", "MNS", "BTT_texto") or by control Name. Renaming any
''' of those tags or names breaks every method that looks them up.
''' </summary>
Public Class Gestion_Uniones

    ''' <summary>
    ''' Together with _asunto and _auth_id, this is passed to every Funciones and
    ''' Funciones_crear_tlp instance the form creates, and it is copied to the configurator form.
    ''' </summary>
    Public _id_cliente As String
    ''' <summary>
    ''' Stored as an Integer even though the second constructor receives a string, so the text is
    ''' converted on assignment. It is concatenated into the id_asunto filters and into the contract
    ''' lookup in the load handler.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' Written as the author (e_crear, e_eliminar or e_anular) of every row this form inserts or
    ''' updates.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Checked before the configurator form is opened, and propagated to it together with
    ''' _permisos_cptcn.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    ''' <summary>
    ''' Scopes every union query, the duplicate-code checks, the new union rows and the grid. It is
    ''' also handed to the configurator.
    ''' </summary>
    Public id_isometrico As Integer
    Public id_union As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Public id_grupo_caracteristica As String = ""
    Private bt_seleccionados As New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Sets the three context fields right after InitializeComponent; id_isometrico still has to be
    ''' assigned separately before the form is shown.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        InitializeComponent()
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub
    ''' <summary>
    ''' Attaches a KeyDown handler that calls accion only when the key is Enter, passing through the
    ''' original sender and event args, so the action can read everything it needs from the text box
    ''' itself.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        AddHandler tb.KeyDown,
        Sub(sender, e)
            If e.KeyCode = Keys.Enter Then
                ' Suppressing the key press stops the Enter keystroke from continuing as a normal
                ' key after the action has run.
                e.SuppressKeyPress = True
                accion(sender, e)
            End If
        End Sub
    End Sub
    ''' <summary>
    ''' Maps a text box to a parameterless action that TextBox_EnterPressed runs when Enter is
    ''' pressed in that box.
    ''' </summary>
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)
    ''' <summary>
    ''' Also attached to the search boxes, alongside the handler from RegistrarTextBox. It
    ''' suppresses Enter and runs the mapped action, and a box with no entry in TextBoxEnterActions
    ''' gets no further action.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim textBox As TextBox = DirectCast(sender, TextBox)
            If TextBoxEnterActions.ContainsKey(textBox) Then
                TextBoxEnterActions(textBox).Invoke()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates one union, or a range of unions, in the current isometric from the code typed in the
    ''' unions search box. It inserts the rows and reads back their ids, records state 1, optionally
    ''' writes cut-union data, revokes locks for the new codes, offers to queue the new ids, and
    ''' rebuilds the union panel and the grid.
    ''' </summary>
    Public Sub añadir_union(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim btt As New Button
        Dim sl As Button = DirectCast(sender, Button)
        Dim codigo_boton As String = ""
        Dim tabla As String = "gstpr_wm_uniones"
        Dim tb As New TextBox
        'Obtenemos el codigo de la union
        Dim tlp_buscador As New TableLayoutPanel
        ' The union panel carries its search box inside a sub-panel tagged "LUPA"; the text typed
        ' there doubles as the code of the union to create.
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "LUPA" Then
                tlp_buscador = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of TextBox)(tlp_buscador)
            If ctr.Name = "tb_buscar" Then
                codigo_boton = DirectCast(ctr, TextBox).Text
                ' A blank or whitespace-only code stops the method before any prompt or database
                ' access.
                If codigo_boton.Trim.Length = 0 Then
                    MsgBox("No ha introducido codigo de unión. Proceso cancelado")
                    Exit Sub
                End If
                Exit For
            End If
        Next
        'Obtenemos Indicador si quiere que sea nueva
        Dim is_nueva As New CheckBox
        ' If no ck_nueva check box is found, is_nueva stays a fresh unchecked box, so the new
        ' unions are created with is_nueva 0.
        For Each ctr In func.ObtenerControles(Of CheckBox)(gb_nueva_union)
            If ctr.Name = "ck_nueva" Then
                is_nueva = ctr
                Exit For
            End If
        Next

        Dim tb_motivo As New TextBox
        Dim motivo As String = ""
        For Each ctr In func.ObtenerControles(Of TextBox)(gb_nueva_union)
            If ctr.Name = "tb_motivo" Then
                tb_motivo = DirectCast(ctr, TextBox)
                motivo = tb_motivo.Text
                Exit For
            End If
        Next

        Dim cb As New ComboBox
        Dim cb_generico As String = ""
        For Each ctr In func.ObtenerControles(Of ComboBox)(gb_nueva_union)
            If ctr.Name = "cb_generico" Then
                ' SelectedValue is the id_motivo_nueva_union value, because the load handler binds
                ' the combo with that column as its value member.
                cb_generico = DirectCast(ctr, ComboBox).SelectedValue
                Exit For
            End If
        Next
        Dim is_nueva_val As String = "0"
        If is_nueva.Checked Then
            is_nueva_val = "1"
        End If
        ' Both prompts appear even for a single code. InputBox returns an empty string on Cancel,
        ' which the length checks below treat as no prefix or no suffix.
        Dim pregunta_prefijo As String = InputBox("Indique si quiere introducir un prefijo alfabético delante de la numeracion de uniones a crear", "NUEVA UNION ALFANUMERICA")
        Dim pregunta_sufijo As String = InputBox("Indique si quiere introducir un sufijo alfabético detrás de la numeracion de uniones a crear", "NUEVA UNION ALFANUMERICA")
        'Creamos el Hashtable para introducir
        Dim lista_hash_uniones As New List(Of Hashtable)
        Dim lista_hash_uniones_cortadas As New List(Of Hashtable)
        ' A code of the form "from&to" creates a whole range. For example, "3&5" with prefix "A"
        ' and suffix "B" produces A3B, A4B and A5B, while a code without "&" creates exactly one
        ' union.
        If codigo_boton.Contains("&") Then
            ' Integer.Parse raises an exception if either bound is not a whole number (for example
            ' "A&5"), and that exception is not caught in this method.
            Dim cod_desde As Integer = Integer.Parse(codigo_boton.Split("&"c)(0).Trim)
            Dim cod_hasta As Integer = Integer.Parse(codigo_boton.Split("&"c)(1).Trim)
            'Comprobamos que el cod_desde sea menor que el cod_hast
            If cod_desde > cod_hasta Then
                ' Equal bounds are allowed and produce a single union; only a start greater than
                ' the end is refused.
                MsgBox("No puede crear uniones en sentido descendente")
                Exit Sub
            End If
            ' With a fixed prefix and suffix, distinct numbers give distinct codes, so a range
            ' never collides with itself; only collisions with existing non-deleted unions are
            ' checked.
            For i = cod_desde To cod_hasta
                codigo_boton = CStr(i)
                If pregunta_prefijo.Length > 0 Then
                    codigo_boton = pregunta_prefijo & CStr(i)
                End If
                If pregunta_sufijo.Length > 0 Then
                    codigo_boton &= pregunta_sufijo
                End If
                'Comprobamos que no exista dicho valor en el isometrico
                Dim existe_union As Boolean = func.existe_valor_en_tabla("SELECT cod_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico & " AND cod_union = '" & codigo_boton.Replace("'", "''") & "';")
                ' The first existing code aborts the whole range. Rows are only collected in this
                ' loop, so nothing has been inserted yet when the method exits.
                If existe_union Then
                    MsgBox("Este isométrico ya contiene una unión con el mismo nombre. Proceso Cancelado")
                    Exit Sub
                End If

                'Añadimos a hash
                Dim hsh As New Hashtable
                ' Each new row carries only the code, the isometric, the new-union flag and the
                ' creation audit fields; characteristics and location are assigned later through
                ' the other buttons.
                hsh.Add("cod_union", codigo_boton)
                hsh.Add("id_isometrico", id_isometrico)
                hsh.Add("is_nueva", is_nueva_val)
                hsh.Add("e_crear", _auth_id)
                hsh.Add("f_crear", Now)
                lista_hash_uniones.Add(hsh)
            Next
        Else
            ' Single-code path: the same prefix and suffix rules and the same duplicate check
            ' apply to the one code typed.
            If pregunta_prefijo.Length > 0 Then
                codigo_boton = pregunta_prefijo & codigo_boton
            End If
            If pregunta_sufijo.Length > 0 Then
                codigo_boton &= pregunta_sufijo
            End If
            'Comprobamos que no exista dicho valor en el isometrico
            Dim existe_union As Boolean = func.existe_valor_en_tabla("SELECT cod_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico & " AND cod_union = '" & codigo_boton.Replace("'", "''") & "';")
            If existe_union Then
                MsgBox("Este isométrico ya contiene una unión con el mismo nombre. Proceso Cancelado")
                Exit Sub
            End If
            Dim hsh As New Hashtable
            hsh.Add("cod_union", codigo_boton)
            hsh.Add("id_isometrico", id_isometrico)
            hsh.Add("is_nueva", is_nueva_val)
            hsh.Add("e_crear", _auth_id)
            hsh.Add("f_crear", Now)
            lista_hash_uniones.Add(hsh)
        End If

        'empezamos el proceso
        If codigo_boton <> "" Then
            ' The new ids are read back by the codes just inserted in this isometric, which the
            ' checks above keep unique among the non-deleted unions.
            func.insert_multiple_tabla(lista_hash_uniones, tabla)
            ' Each code becomes its own parameter. For example, two codes give @cod0 and @cod1,
            ' and the read-back query then filters with "cod_union IN (@cod0,@cod1)".
            Dim lista_codigos As New List(Of String)
            Dim parametros As New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id_isometrico", id_isometrico)}
            For Each h As Hashtable In lista_hash_uniones
                lista_codigos.Add("@cod" & lista_codigos.Count)
                parametros.Add(New MySqlConnector.MySqlParameter(lista_codigos.Last, h("cod_union").ToString))
            Next
            Dim lista_id_union As New List(Of String)
            ' Because the query matches on code, id and non-deletion, it returns one id per row
            ' that the insert actually created, so lista_id_union may be shorter than the list of
            ' requested codes.
            For Each row As DataRow In func.Consulta_datatable_p("SELECT id_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico = @id_isometrico AND cod_union IN (" & String.Join(",", lista_codigos) & ");", parametros).Rows
                lista_id_union.Add(row.Item("id_union").ToString)
            Next
            ' No id found means no row was inserted. In that case no state, lock,
            ' queue or refresh step runs, but the checkbox and motivo below are still reset.
            If lista_id_union.Count = 0 Then
                MsgBox("Se ha producido un error durante el proceso, revise los datos.")
            Else
                'Insertamos en la tabla de estado 
                func.añadir_estado_uniones("insert", lista_id_union, 1, "", DateTime.Now.ToString("yyyy-MM-dd"))
                'Añadimos dado de descripcion en caso de ser nueva
                If is_nueva_val = "1" Then
                    ' Cut-union data is written only when the check box was ticked. Every new
                    ' union gets the same motivo and generic motive, with cuenta_cliente set to 1.
                    For Each id In lista_id_union
                        Dim hsh As New Hashtable
                        hsh.Add("id_union", id)
                        hsh.Add("cuenta_cliente", 1)
                        hsh.Add("motivo", motivo)
                        hsh.Add("id_motivo_nueva_union", cb_generico)
                        hsh.Add("is_nueva", "1")
                        hsh.Add("e_crear", _auth_id)
                        hsh.Add("f_crear", Now)
                        lista_hash_uniones_cortadas.Add(hsh)
                    Next
                End If
                If is_nueva_val = "1" Then
                    func.insert_multiple_tabla(lista_hash_uniones_cortadas, "gstpr_wm_datos_uniones_cortadas")
                End If
                ' Despite its name, this list holds the cod_union texts of the requested rows, not
                ' their numeric ids; these codes are what the lock revocation receives.
                Dim lista_id_union_creadas As New List(Of String)
                For Each h As Hashtable In lista_hash_uniones
                    Dim id_str As String = Convert.ToString(h("cod_union"), Globalization.CultureInfo.InvariantCulture)
                    If Not String.IsNullOrWhiteSpace(id_str) Then
                        lista_id_union_creadas.Add(id_str)
                    End If
                Next
                If lista_id_union_creadas.Count > 0 Then
                    ' The revocation is skipped when no non-blank code was collected.
                    LorneRelWdumpUnionBloqueo.RevocarBloqueosTrasCrearUniones(_asunto, id_isometrico, lista_id_union_creadas, Nothing)
                End If
                MsgBox("El proceso se ha concluido correctamente.")
                ' Only values that parse as positive integers are offered for queueing, so an
                ' empty or malformed id from the read-back is dropped silently.
                Dim lista_ids_uniones_cola As New List(Of Integer)
                For Each valor_id_uni In lista_id_union
                    Dim id_union_cola As Integer = 0
                    If Integer.TryParse(Convert.ToString(valor_id_uni, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id_union_cola) AndAlso id_union_cola > 0 Then
                        lista_ids_uniones_cola.Add(id_union_cola)
                    End If
                Next
                ' Runs after the success message, with this form as owner.
                LorneRelColaUnionAcciones.OfrecerEncolarUnionesNuevas(Me, _asunto, _auth_id, lista_ids_uniones_cola)

                Dim nuevo_tlp As New TableLayoutPanel
                ' crear_tlp_uniones removes the current union panel from gb_uniones_uni itself;
                ' adding the returned panel here is what puts the refreshed buttons back on
                ' screen.
                nuevo_tlp = crear_tlp_uniones(id_isometrico)
                gb_uniones_uni.Controls.Add(nuevo_tlp)
                llenar_gb_datos_uniones()
            End If
            'Reiniciamos la caja de nueva_union y su motivo
            is_nueva.Checked = False
            ' Clears the motive text and, together with the check box above, runs whether or not
            ' any id was read back.
            tb_motivo.ResetText()
        End If
    End Sub

    ''' <summary>
    ''' Soft-deletes the selected unions by stamping e_eliminar and f_eliminar. Every other query in
    ''' this form filters on f_eliminar IS NULL, so deleted unions vanish from the lists and from
    ''' the grid.
    ''' </summary>
    Public Sub eliminar_union(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tabla As String = "gstpr_wm_uniones"
        Dim tlp_borrar_uni As New TableLayoutPanel
        Dim lista_id_union_borrar As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            ' The union buttons live in the panel tagged "BTT" inside gb_uniones_uni. A button
            ' counts as selected when its AccessibleDescription equals 1, which
            ' marcar_uniones_desde_dgw also sets.
            If ctr.Tag = "BTT" Then
                tlp_borrar_uni = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_borrar_uni)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_union_borrar.Add(func.id_dato(btn.Text))
            End If
        Next

        'Creamos el Hashtable para introducir
        Dim lista_hash_uniones As New List(Of Hashtable)
        ' Rows are built only on Yes. On No or Cancel, or with no selection, the list stays empty
        ' and the method ends without writing or showing any message.
        If MsgBox("Quiere eliminar la/s union/es seleccionada/s", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            For Each i In lista_id_union_borrar
                Dim hsh As New Hashtable
                hsh.Add("id_union", i)
                hsh.Add("e_eliminar", _auth_id)
                hsh.Add("f_eliminar", Now)
                lista_hash_uniones.Add(hsh)
            Next
        End If
        'empezamos el proceso
        Dim ml_ip As Integer = 0
        ' Reads the table's next AUTO_INCREMENT value from information_schema for the 'intranet'
        ' schema.
        Dim ultimo_ai As Integer = func.Consulta_string("select auto_increment from information_schema.tables where TABLE_SCHEMA='intranet' and TABLE_NAME='" & tabla & "'", "auto_increment")
        If lista_hash_uniones.Count <> 0 Then
            Dim tabla_end_uniones As New DataTable
            ' The helper's return value decides the outcome: zero is reported as an error, and
            ' anything else continues with the follow-up steps.
            ml_ip = func.update_multiple_tabla(lista_hash_uniones, tabla, "id_union", tabla_end_uniones)
        End If

        If lista_hash_uniones.Count <> 0 And ml_ip <> 0 Then
            ' Records state 2 for the deleted unions, dated with today's date in yyyy-MM-dd
            ' format.
            func.añadir_estado_uniones("update", lista_id_union_borrar, 2, "id_estado_activo", DateTime.Now.ToString("yyyy-MM-dd"))
            ' Lock registration happens only for deletions; annulment does not call it.
            LorneRelWdumpUnionBloqueo.RegistrarBloqueosTrasEliminarUniones(_asunto, _auth_id, lista_id_union_borrar, Nothing)
            MsgBox("El proceso se ha concluido correctamente.")
            ' Rebuilds the union panel so the deleted buttons disappear, then refreshes the grid.
            tlp_borrar_uni = crear_tlp_uniones(id_isometrico)
            gb_uniones_uni.Controls.Add(tlp_borrar_uni)
            llenar_gb_datos_uniones()
        ElseIf lista_hash_uniones.Count <> 0 And ml_ip = 0 Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
    End Sub
    ''' <summary>
    ''' Same flow as eliminar_union, but it stamps e_anular and f_anular instead of the deletion
    ''' fields. Annulled unions therefore keep f_eliminar empty and stay in the union queries and
    ''' the grid, now carrying state 3.
    ''' </summary>
    Public Sub anular_union(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tabla As String = "gstpr_wm_uniones"
        Dim tlp_borrar_uni As New TableLayoutPanel
        Dim lista_id_union_borrar As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_borrar_uni = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_borrar_uni)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_union_borrar.Add(func.id_dato(btn.Text))
            End If
        Next

        'Creamos el Hashtable para introducir
        Dim lista_hash_uniones As New List(Of Hashtable)
        If MsgBox("Quiere anular la/s union/es seleccionada/s", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            For Each i In lista_id_union_borrar
                Dim hsh As New Hashtable
                hsh.Add("id_union", i)
                hsh.Add("e_anular", _auth_id)
                hsh.Add("f_anular", Now)
                lista_hash_uniones.Add(hsh)
            Next
        End If
        'empezamos el proceso
        Dim ml_ip As Integer = 0
        If lista_hash_uniones.Count <> 0 Then
            Dim tabla_end_uniones As New DataTable
            ml_ip = func.update_multiple_tabla(lista_hash_uniones, tabla, "id_union", tabla_end_uniones)
        End If

        If lista_hash_uniones.Count <> 0 And ml_ip <> 0 Then
            ' State 3 is recorded the same way deletion records state 2, with no lock
            ' registration.
            func.añadir_estado_uniones("update", lista_id_union_borrar, 3, "id_estado_activo", DateTime.Now.ToString("yyyy-MM-dd"))
            MsgBox("El proceso se ha concluido correctamente.")
            tlp_borrar_uni = crear_tlp_uniones(id_isometrico)
            gb_uniones_uni.Controls.Add(tlp_borrar_uni)
            llenar_gb_datos_uniones()
        ElseIf lista_hash_uniones.Count <> 0 And ml_ip = 0 Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
    End Sub
    ''' <summary>
    ''' Builds the union button panel for an isometric: it replaces the existing panel, generates
    ''' the list and search panel from the union queries, wires Enter-to-filter on its search box,
    ''' and connects the add, delete and annul buttons. Callers must add the returned panel to
    ''' gb_uniones_uni themselves.
    ''' </summary>
    Public Function crear_tlp_uniones(id_isometrico As Integer) As TableLayoutPanel
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        ' Only the first TableLayoutPanel found is removed, so the group box is expected to hold a
        ' single union panel at a time.
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            tlp = ctr
            gb_uniones_uni.Controls.Remove(tlp)
            Dim tlp_viejo As TableLayoutPanel = tlp
            ' Disposal is posted to the message loop rather than done immediately. That way, when
            ' this runs from a Click inside the old panel (add, delete or annul), the panel is not
            ' disposed while its handler is still executing.
            Me.BeginInvoke(New Action(AddressOf tlp_viejo.Dispose))
            Exit For
        Next
        Dim txt_desplegable As String = ""
        Dim txt_buscador As String = ""
        ' Both queries use the same isometric filter; the final argument, 0 or 1, selects the list
        ' query or the search query.
        txt_desplegable = func.texto_consulta_union("", "", " u.id_isometrico = " & id_isometrico, 0)
        txt_buscador = func.texto_consulta_union("", "", " u.id_isometrico = " & id_isometrico, 1)
        Dim lista_delegate As New Dictionary(Of String, [Delegate])
        ' lista_delegate is left empty, so the generated union buttons get no click handlers from
        ' this map.
        tlp = func_crear.generar_tlp_completo_sin_acciones_gpt("1,3,4,5", 35, 11, 1, txt_desplegable, 4, "tlp_uniones", 40, 16, txt_buscador, lista_delegate)
        Dim tb As New TextBox
        tb = func.buscar_tb_en_tlp(tlp)
        ' filtrar_botones2 receives only the sender and the event args, so the search SQL and the
        ' handler map travel on the text box itself, in AccessibleName and Tag.
        tb.AccessibleName = txt_buscador
        tb.Tag = lista_delegate
        RegistrarTextBox(tb, AddressOf func_crear.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed
        'Obtenemos el tlp_mas y menos
        Dim tlp_MÁS_MENOS As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(tlp)
            ' The "MAS" sub-panel holds the add controls; every button in it is wired to
            ' añadir_union.
            If ctr.Tag = "MAS" Then
                tlp_MÁS_MENOS = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_MÁS_MENOS)
            Dim bt As New Button
            AddHandler DirectCast(ctr, Button).Click, AddressOf añadir_union
        Next
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(tlp)
            If ctr.Tag = "MNS" Then
                tlp_MÁS_MENOS = ctr
                Exit For
            End If
        Next
        ' In the "MNS" sub-panel, buttons are told apart by Name: bt_menos deletes, bt_anular
        ' annuls, and any other button is left unwired.
        For Each ctr In func.ObtenerControles(Of Button)(tlp_MÁS_MENOS)
            Dim bt As New Button
            If ctr.Name = "bt_menos" Then
                AddHandler DirectCast(ctr, Button).Click, AddressOf eliminar_union
            ElseIf ctr.Name = "bt_anular" Then
                AddHandler DirectCast(ctr, Button).Click, AddressOf anular_union
            End If

        Next
        Return tlp
    End Function
    'Crear equipo y distancia
    Public Function crear_tlp_localizacion() As TableLayoutPanel
        ' Builds a two-column panel with Tramo and Circuito buttons and a multiline text box
        ' beside each. Clicking a button marks it as the single choice in its group box and
        ' rebuilds the list of selectable tramos or circuits.
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        tlp = func_crear.crear_tlp(2, 3, "tlp_localizacion", 0)
        'Creamos los botones
        Dim bt_tramo As New Button
        bt_tramo = func.crear_cuadro_herramienta(5, "bt_tramo", "Tramo", 0, 1)
        ' Both handlers run on each click, in the order added: first the single-selection marking,
        ' then the rebuild of the selection panel.
        AddHandler bt_tramo.Click, AddressOf func.seleccionar_boton_unico_groupbox
        ' guardar_ubicacion later tells the two buttons apart by Name (bt_tramo or bt_circuito),
        ' so those names must not change.
        AddHandler bt_tramo.Click, AddressOf llenar_gb_seleccionar_ubicación

        Dim bt_circuito As New Button
        bt_circuito = func.crear_cuadro_herramienta(5, "bt_circuito", "Circuito", 0, 1)
        AddHandler bt_circuito.Click, AddressOf func.seleccionar_boton_unico_groupbox
        AddHandler bt_circuito.Click, AddressOf llenar_gb_seleccionar_ubicación

        Dim tb_tramo As New TextBox
        tb_tramo = func.crear_cuadro_herramienta(2, "tb_tramo", "", 0, 0)
        tb_tramo.Multiline = True

        Dim tb_circuito As New TextBox
        tb_circuito = func.crear_cuadro_herramienta(2, "tb_circuito", "", 0, 0)
        tb_circuito.Multiline = True


        tlp.Controls.Add(bt_tramo, 0, 1)
        tlp.Controls.Add(bt_circuito, 0, 2)
        tlp.Controls.Add(tb_tramo, 1, 1)
        tlp.Controls.Add(tb_circuito, 1, 2)

        Return tlp
    End Function


    ''' <summary>
    ''' Replaces the selection panel in gb_seleccionar_ubicación_uniones with one for the clicked
    ''' location type. The button Text ("Tramo" or "Circuito") selects the query and also becomes
    ''' part of the group box title.
    ''' </summary>
    Public Sub llenar_gb_seleccionar_ubicación(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        Dim btn As Button = DirectCast(sender, Button)
        Dim localizacion As String = btn.Text
        Dim tlp As New TableLayoutPanel
        'Eliminamos el tlp preexistente
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación_uniones)
            ' Only the first panel is removed before the new one is added, so repeated clicks do
            ' not stack panels.
            tlp = ctr
            gb_seleccionar_ubicación_uniones.Controls.Remove(tlp)
            Exit For
        Next
        ' Any Text other than "Tramo" or "Circuito" produces a panel built from an empty query.
        tlp = Me.crear_tlp_seleccionar_ubicación(localizacion)
        gb_seleccionar_ubicación_uniones.Controls.Add(tlp)
        gb_seleccionar_ubicación_uniones.Text = "Seleccionar " & localizacion
        ' Adds single-selection click handling to the new location buttons, which
        ' guardar_ubicacion then reads through Tag 1.
        Dim conteo As Integer = Me.agregar_eventos_button_btt(gb_seleccionar_ubicación_uniones)
    End Sub


    ''' <summary>
    ''' Builds the selectable list of tramos (limited to the current isometric) or circuits (limited
    ''' to the current asunto). Each button click goes through seleccionar_boton_unico_tlp_gpt, and
    ''' the search box filters on Enter.
    ''' </summary>
    Public Function crear_tlp_seleccionar_ubicación(localizacion As String) As TableLayoutPanel
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim txt_consulta As String = ""
        If localizacion = "Circuito" Then
            txt_consulta = func.texto_consulta_circuito(_asunto, 0)
        ElseIf localizacion = "Tramo" Then
            txt_consulta = func.texto_consulta_tramo(id_isometrico)
        End If
        Dim txt_desplegable As String = ""
        Dim txt_buscador As String = ""
        Dim tlp As New TableLayoutPanel
        txt_desplegable = txt_consulta
        ' The same SQL is used for both the list and the search.
        txt_buscador = txt_consulta
        Dim lista_delegate3 As New Dictionary(Of String, [Delegate])
        lista_delegate3.Add("Click", New EventHandler(AddressOf func.seleccionar_boton_unico_tlp_gpt))
        tlp = func_crear.generar_tlp_completo_sin_acciones_gpt("1, 4", 30, 11, 1, txt_desplegable, 5, "tlp_seleccionar_ubicación", 25, 12, txt_buscador, lista_delegate3)
        Dim tb As New TextBox
        tb = func.buscar_tb_en_tlp(tlp)
        tb.AccessibleName = txt_buscador
        tb.Tag = lista_delegate3
        RegistrarTextBox(tb, AddressOf func_crear.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed

        Return tlp
    End Function

    ''' <summary>
    ''' Shows the selectable values for the characteristic whose button was clicked. A
    ''' characteristic whose id_cuadro_herramienta is 2 gets a free-text box; any other value gets a
    ''' list of value buttons.
    ''' </summary>
    Public Sub llenar_gb_valores(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim btn As New Button
        btn = DirectCast(sender, Button)
        ' The characteristic id is taken from the clicked button's Text through id_dato.
        Dim id_caracteristica As String = func.id_dato(btn.Text)
        Dim tlp As New TableLayoutPanel
        'Eliminamos el tlp preexistente
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_valores)
            tlp = ctr
            gb_valores.Controls.Remove(tlp)
            Exit For
        Next
        'Definimos si es nueva la consulta, y donde ponemos los valores
        If Integer.Parse(func.Consulta_string("SELECT id_cuadro_herramienta FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica, "id_cuadro_herramienta")) = 2 Then
            tlp = crear_tlp_valores_cuadro_texto(id_caracteristica)
        Else
            tlp = crear_tlp_valores(id_caracteristica)
        End If
        gb_valores.Controls.Add(tlp)
        gb_valores.Text = "Valores Seleccionables " & btn.Text
        ' Adds click wiring according to gb_valores' Name; a group box whose Name matches none of
        ' the cases in agregar_eventos_button_btt gets no extra handlers.
        Dim conteo As Integer = Me.agregar_eventos_button_btt(gb_valores)
    End Sub
    ''' <summary>
    ''' Builds the value buttons for a characteristic from configuration stored on the
    ''' characteristic's row: the source table, the id and name columns, an optional specific
    ''' filter, the sort column and whether to restrict by asunto.
    ''' </summary>
    Public Function crear_tlp_valores(id_caracteristica As String) As TableLayoutPanel
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim hsh As New Hashtable
        ' Only characteristics with id_tipo_caracteristica 1, 3 or 4 return a row here, matching
        ' the filter the load handler uses for the characteristic list.
        hsh = func.crear_hashtable_desde_dt(func.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))
        Dim campoid As String = ""
        Dim campo_nombre As String = ""
        Dim tabla_caracteristica As String = ""
        Dim filtro_especifico As String = ""
        Dim order_by As String = ""
        Dim filtro_asunto As String = ""
        campoid = hsh("campoid").ToString
        campo_nombre = hsh("campo_nombre").ToString
        tabla_caracteristica = hsh("tabla_caracteristica").ToString
        filtro_especifico = hsh("filtro_especifico").ToString
        order_by = hsh("order_by").ToString
        filtro_asunto = hsh("filtro_asunto").ToString
        ' filtro_asunto 1 adds the asunto restriction. It starts with WHERE when there is no
        ' specific filter and with AND otherwise, so a non-empty filtro_especifico has to supply
        ' its own WHERE clause.
        If filtro_asunto = 1 Then
            If filtro_especifico = "" Then
                filtro_asunto = " WHERE id_asunto = " & _asunto
            Else
                filtro_asunto = " AND id_asunto = " & _asunto
            End If
        Else
            filtro_asunto = ""
        End If
        Dim txt_desplegable As String = ""
        Dim txt_buscador As String = ""
        Dim tlp As New TableLayoutPanel
        ' Example: table t_x, columns id_x and nom_x, no specific filter, filtro_asunto 1, asunto
        ' 7 and order_by nom_x give "Select id_x As id, nom_x As cod FROM t_x WHERE id_asunto = 7
        ' ORDER BY nom_x ASC;".
        txt_desplegable = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico.Replace("@dato", id_grupo_caracteristica) & filtro_asunto & " ORDER BY " & order_by & " ASC;"
        ' The search variant filters the aliased cod column with HAVING on the '%XXX%' pattern and
        ' sorts numerically through CAST AS UNSIGNED, unlike the list's ORDER BY order_by.
        txt_buscador = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico.Replace("@dato", id_grupo_caracteristica) & filtro_asunto & " HAVING cod LIKE '%XXX%' ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"
        Dim lista_delegate3 As New Dictionary(Of String, [Delegate])
        lista_delegate3.Add("Click", New EventHandler(AddressOf func.seleccionar_boton_unico_tlp_gpt))
        ' The panel reuses the name tlp_seleccionar_ubicación and only the "4" layout option.
        tlp = func_crear.generar_tlp_completo_sin_acciones_gpt("4", 30, 11, 1, txt_desplegable, 5, "tlp_seleccionar_ubicación", 25, 12, txt_buscador, lista_delegate3)
        Dim tb As New TextBox
        tb = func.buscar_tb_en_tlp(tlp)
        tb.AccessibleName = txt_buscador
        tb.Tag = lista_delegate3
        RegistrarTextBox(tb, AddressOf func_crear.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed
        Return tlp
    End Function

    ''' <summary>
    ''' Builds a panel holding just one text box, tb_valor, for free-text characteristics.
    ''' </summary>
    Public Function crear_tlp_valores_cuadro_texto(id_caracteristica As String) As TableLayoutPanel
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        tlp = func_crear.crear_tlp(5, 5, "tlp_seleccionar_ubicación", 0)
        ' The "BTT_texto" tag is how guardar_caracteristica knows to read typed text instead of
        ' selected buttons.
        tlp.Tag = "BTT_texto"
        Dim tb_valor As New TextBox
        tb_valor = func.crear_cuadro_herramienta(2, "tb_valor", "", 1, 1)
        tlp.Controls.Add(tb_valor, 0, 0)
        Return tlp
    End Function

    ''' <summary>
    ''' Replaces the data grid panel and retitles gb_datos_uniones with the isometric code. Every
    ''' write action calls this at its end so the grid reflects the database.
    ''' </summary>
    Public Sub llenar_gb_datos_uniones()
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_datos_uniones)
            tlp = ctr
            gb_datos_uniones.Controls.Remove(tlp)
            Exit For
        Next
        tlp = crear_tlp_datos_union(id_isometrico)
        gb_datos_uniones.Controls.Add(tlp)
        Dim cod_isometrico As String = ""
        ' The isometric code is read again on every refresh rather than cached from the load
        ' handler.
        cod_isometrico = func.Consulta_string("Select i.cod_isometrico FROM gstpr_wm_isometricos As i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
        gb_datos_uniones.Text = "Datos Uniones del Isométrico " & cod_isometrico
    End Sub

    ''' <summary>
    ''' Builds a one-cell panel holding a grid of every non-deleted union of the isometric, with its
    ''' state, circuit, tramo and general characteristics resolved to readable codes.
    ''' Double-clicking a row selects that union's button.
    ''' </summary>
    Public Function crear_tlp_datos_union(id_isometrico As Integer) As TableLayoutPanel
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        tlp = func.crear_tlp(1, 1, "tlp_datos_uniones", 0)
        Dim tabla_union As New DataTable
        ' Unions with no characteristic row or no state row still appear, because the unmatched
        ' LEFT JOIN yields a NULL f_eliminar that passes the IS NULL test. The LPAD ordering pads
        ' codes to three characters ("7" sorts as "007", before "012"), and MySQL truncates longer
        ' codes, so "1000" sorts as "100".
        tabla_union = func.Consulta_datatable("SET @id_isometrico =" & id_isometrico & ";
SELECT DISTINCT
u.id_union
, u.cod_union
, ea.cod_estado_activo as Estado
, ct.cod_circuito
, tr.cod_tramo
, d.diametro_pulgadas
, t.tipo_union
, z.cod_ubicacion
, s.`schedule`
, r.rating
, m.material
, uc.union_critica
, tc.tipo_conexion_union
-- , ti.cod_tie_in
, c.tie_in
, n.cod_n_pernos
, c.peso
, um.unidad_medida
, ep.cod_especificacion
, p.linea
, c.autorizacion_cambio
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as c on c.id_union=u.id_union
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=c.diametro
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=c.tipo_union
LEFT JOIN gstpr_wm_ubicacion as z on z.id_ubicacion=c.zona_trabajo
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=c.`schedule`
LEFT JOIN gstpr_iso_rating as r on r.id_rating=c.rating
LEFT JOIN gstpr_iso_material as m on m.id_material=c.material
LEFT JOIN gstpr_iso_union_critica as uc on uc.id_union_critica=c.union_critica
LEFT JOIN gstpr_iso_tipo_conexion_union as tc on tc.id_tipo_conexion_union=c.tipo_conexion
LEFT JOIN gstpr_iso_tie_in as ti on ti.id_tie_in=c.tie_in
LEFT JOIN gstpr_wm_numero_pernos as n on n.id_n_pernos=c.num_pernos
LEFT JOIN gstpr_wm_unidades_medida as um on um.id_unidad_media=c.unidad_medida
LEFT JOIN gstpr_wm_uniones_especificacion as ep on ep.id_especificacion=c.cod_especificacion
" & CircuitoSpoolAsignacion.SqlJoinCircuitosDesdeUnion(_asunto, "ct", "trm") & "
LEFT JOIN gstpr_wm_tramos as tr on tr.id_tramo=u.id_tramo
LEFT JOIN gstpr_wm_datos_estados_union as e on e.id_union=u.id_union
LEFT JOIN gstpr_wm_estados_activos as ea on ea.id_estado_activo=e.id_estado_activo
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=c.Preciario
WHERE u.f_eliminar IS NULL AND c.f_eliminar IS NULL AND e.f_eliminar IS NULL AND u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico = @id_isometrico)
ORDER BY LPAD(u.cod_union, 3, '0') ASC")
        'Creamos el datagrid
        Dim dgw As New DataGridView
        dgw = func.crear_datagridview(tabla_union, "dtg_datos_union", 19, "1")
        ' The grid must keep an id_union column, because the double-click handler reads the cell
        ' of that name.
        AddHandler dgw.CellDoubleClick, AddressOf marcar_uniones_desde_dgw
        dgw.RowHeadersVisible = False
        tlp.Controls.Add(dgw, 0, 0)

        Return tlp
    End Function
    ''' <summary>
    ''' Writes the chosen value to the chosen characteristic column for every selected union. Unions
    ''' that already have a general-characteristics row are updated, and those without one get a new
    ''' row; a change to zona_trabajo also triggers a tramo recalculation.
    ''' </summary>
    Public Sub guardar_caracteristica(sender As Button, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        'Necesitamos obtener las uniones, las caracteristicas y el valor
        'Obtenemos las uniones seleccionadas
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            ' Union buttons are selected through AccessibleDescription 1, while the characteristic
            ' buttons below are selected through Tag 1, matching how each list marks its choice.
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        'Obtenemos las caracteristicas seleccionadas
        Dim tlp_caracteristicas As New TableLayoutPanel
        Dim lista_id_caracteristicas As New List(Of String)

        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_configurar_uniones)
            If ctr.Tag = "BTT" Then
                tlp_caracteristicas = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_caracteristicas)
            Dim btn As New Button
            btn = ctr
            If btn.Tag = 1 Then
                lista_id_caracteristicas.Add(func.id_dato(btn.Text))
            End If
        Next
        'Obtenemos los valores seleccionados
        Dim tlp_valores As New TableLayoutPanel
        Dim lista_valores As New List(Of String)

        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_valores)
            ' The values group box holds either a button list tagged "BTT" or a free-text panel
            ' tagged "BTT_texto", depending on which one llenar_gb_valores built last.
            If ctr.Tag = "BTT" Or ctr.Tag = "BTT_texto" Then
                tlp_valores = ctr
                Exit For
            End If
        Next
        If tlp_valores.Tag = "BTT_texto" Then
            For Each ctr In func.ObtenerControles(Of TextBox)(tlp_valores)
                Dim btn As New TextBox
                btn = ctr
                ' Every text box in the free-text panel must contain something; an empty one
                ' cancels the whole save before any query runs.
                If btn.TextLength > 0 Then
                    ' Typed text also passes through id_dato, the same as button text does.
                    lista_valores.Add(func.id_dato(btn.Text))
                Else
                    MsgBox("Introduzca un valor. Proceso cancelado")
                    Exit Sub
                End If
            Next
        Else
            For Each ctr In func.ObtenerControles(Of Button)(tlp_valores)
                Dim btn As New Button
                btn = ctr
                If btn.AccessibleDescription = 1 Then
                    lista_valores.Add(func.id_dato(btn.Text))
                End If
            Next
        End If

        ' Checked in this order: no union, then no characteristic, then no value. Only the first
        ' missing item is reported.
        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        ElseIf lista_id_caracteristicas.Count = 0 Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        ElseIf lista_valores.Count = 0 Then
            MsgBox("No ha seleccionado ningún valor. Proceso cancelado")
            Exit Sub
        End If
        'Empezamos las agrupaciones
        Dim text_uniones As String = String.Join(",", lista_id_uniones)
        Dim text_id_caracteristicas As String = String.Join(",", lista_id_caracteristicas)
        ' Several selected values are stored as one comma-joined text, for example "4,9".
        Dim text_id_valores As String = String.Join(",", lista_valores)
        ' The selected characteristic's cod_caracteristica is used directly as the column name in
        ' the general-characteristics table.
        Dim dato_caracteristica As String = func.Consulta_string("SELECT cod_caracteristica FROM gstpr_wm_caracteristicas WHERE id_caracteristica IN (" & text_id_caracteristicas & ")", "cod_caracteristica")
        Dim tabla_actualizar As New DataTable
        ' Only non-deleted rows count as existing, so a union whose row was soft-deleted gets a
        ' fresh row inserted.
        tabla_actualizar = func.Consulta_datatable("SELECT id_datos_caracteristicas_union, id_union, " & dato_caracteristica & " FROM gstpr_wm_datos_caracteristicas_union_generales WHERE 
f_eliminar IS NULL AND id_union IN (" & text_uniones & ");")
        Dim lista_hash_upd_nueva As New List(Of Hashtable)
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            ' Each one-entry hashtable maps the characteristic row id to its union id, so the
            ' loops below can produce both the update key and the list of unions that already have
            ' a row.
            hsh.Add(row.Item("id_datos_caracteristicas_union"), row.Item("id_union"))
            dt_hash.Add(hsh)
        Next
        Dim lista_array_uniones_en_tabla As New List(Of String)
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                'uniones ya existentes en la tabla
                Dim hsh As New Hashtable
                ' Example: unions 10 and 11 are selected, and only 10 has row 55. This produces an
                ' update for row 55 (union 10) here and an insert for union 11 in the next loop.
                hsh.Add("id_datos_caracteristicas_union", h.Key)
                hsh.Add("id_union", h.Value)
                hsh.Add(dato_caracteristica, text_id_valores)
                hsh.Add("e_crear", _auth_id)
                hsh.Add("f_crear", Now)
                lista_hash_upd.Add(hsh)
                lista_array_uniones_en_tabla.Add(h.Value)
            Next
        Next
        'uniones que no hay registro
        For Each valor In lista_id_uniones
            If Not IsDBNull(valor) Then
                ' The membership test compares union ids as text, the form in which both lists
                ' hold them.
                If Not lista_array_uniones_en_tabla.Contains(valor) Then
                    Dim hsh As New Hashtable
                    hsh.Add("id_union", valor)
                    hsh.Add(dato_caracteristica, text_id_valores)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd_nueva.Add(hsh)
                End If
            End If
        Next
        Dim insertado_actualizado As Integer = 0
        Dim insertado_nuevo As Integer = 0
        If lista_hash_upd.Count <> 0 Then
            insertado_actualizado = func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_datos_caracteristicas_union_generales", "id_datos_caracteristicas_union")
        End If
        If lista_hash_upd_nueva.Count <> 0 Then
            insertado_nuevo = func.insert_multiple_tabla(lista_hash_upd_nueva, "gstpr_wm_datos_caracteristicas_union_generales")
        End If

        ' A batch counts as failed when it had rows but its helper returned zero. If either batch
        ' fails, the error message wins even if the other batch succeeded.
        If (lista_hash_upd.Count <> 0 AndAlso insertado_actualizado = 0) OrElse (lista_hash_upd_nueva.Count <> 0 AndAlso insertado_nuevo = 0) Then
            ' Se produjo un error en alguna de las inserciones/actualizaciones
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        ElseIf lista_hash_upd.Count > 0 OrElse lista_hash_upd_nueva.Count > 0 Then
            ' Al menos una inserción/actualización se realizó correctamente
            MsgBox("El proceso se ha concluido correctamente.")
            ' The column-name comparison ignores case, so the recalculation also runs for a code
            ' stored as "ZONA_TRABAJO".
            If String.Equals(dato_caracteristica, "zona_trabajo", StringComparison.OrdinalIgnoreCase) Then
                SpoolEtapasRecalc.RecalcularTramosPorUniones(lista_id_uniones, _auth_id, "ZONA_TRABAJO_CAMBIO")
            End If
        End If
        ' The grid is refreshed after both success and error, but not after the early
        ' cancellations above.
        llenar_gb_datos_uniones()
    End Sub
    ''' <summary>
    ''' Assigns the chosen tramo or circuit to the selected unions in gb_wm_uniones. In spool mode,
    ''' circuit assignment goes through a dedicated exception routine. A tramo change captures each
    ''' union's previous tramo first, so the spool stages can be recalculated afterwards.
    ''' </summary>
    Public Sub guardar_ubicacion(sender As Button, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        'Necesitamos obtener las uniones, las caracteristicas y el valor
        'Obtenemos las uniones seleccionadas
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next

        'Obtenemos el elemento de localización seleccionada
        Dim caracteristica_valor As String = ""
        Dim tlp_localizaciones As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_localizacion)
            ' The location type comes from the panel named tlp_localizacion built by
            ' crear_tlp_localizacion, and within it from the Name of the button whose Tag is 1.
            If ctr.Name = "tlp_localizacion" Then
                tlp_localizaciones = ctr
                Exit For
            End If
        Next


        For Each ctr In func.ObtenerControles(Of Button)(tlp_localizaciones)
            Dim btn As New Button
            btn = ctr
            If btn.Tag = 1 Then
                ' No Exit For here, so if several buttons had Tag 1 the last one found would
                ' decide the type.
                caracteristica_valor = btn.Name
            End If
        Next

        Dim tlp_valores As New TableLayoutPanel
        Dim lista_valores As New List(Of String)

        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación_uniones)
            If ctr.Tag = "BTT" Then
                tlp_valores = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_valores)
            Dim btn As New Button
            btn = ctr
            ' Location buttons mark selection through Tag 1, as the characteristic buttons do, not
            ' through AccessibleDescription.
            If btn.Tag = 1 Then
                lista_valores.Add(func.id_dato(btn.Text))
            End If
        Next

        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        ElseIf caracteristica_valor = "" Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        ElseIf lista_valores.Count = 0 Then
            MsgBox("No ha seleccionado ningún valor. Proceso cancelado")
            Exit Sub
        End If
        'Empezamos las agrupaciones
        Dim text_uniones As String = String.Join(",", lista_id_uniones)
        Dim text_valores_localizaciones As String = String.Join(",", lista_valores)
        'Obtenemos el tipo de valor a sustituir
        Dim tabla_actualizar As New DataTable
        Dim trozo_valor As String = ""
        If caracteristica_valor = "bt_tramo" Then
            ' The button name picks which column of gstpr_wm_uniones is rewritten: id_tramo or
            ' id_circuito.
            trozo_valor = "id_tramo"
        ElseIf caracteristica_valor = "bt_circuito" Then
            trozo_valor = "id_circuito"
        End If
        ' En modo SPOOL: asignar circuito via bt_circuito pasa por la excepcion.
        If caracteristica_valor = "bt_circuito" AndAlso CircuitoSpoolAsignacion.EsModoSpool(_asunto) Then
            ' In spool mode, one union without a spool blocks the whole assignment, and the count
            ' is shown in the message.
            Dim noSpool As Integer = CircuitoSpoolAsignacion.ContarUnionesSinSpool(lista_id_uniones)
            If noSpool > 0 Then
                MsgBox("En modo SPOOL no puede asignar circuito a uniones sin spool (" & noSpool.ToString(Globalization.CultureInfo.InvariantCulture) & "). Asigne primero el tramo/spool.")
                Exit Sub
            End If
            Dim idCircuitoN As Integer = 0
            ' The exception routine takes a single circuit id, so a comma-joined selection such as
            ' "3,4", or a non-positive id, is refused as not valid.
            If Not Integer.TryParse(If(text_valores_localizaciones, "").Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idCircuitoN) OrElse idCircuitoN <= 0 Then
                MsgBox("Circuito no válido. Proceso cancelado.")
                Exit Sub
            End If
            If CircuitoSpoolAsignacion.AsignarCircuitoUnionExcepcion(lista_id_uniones, idCircuitoN, _auth_id, True) Then
                MsgBox("El proceso se ha concluido correctamente.")
            Else
                MsgBox("Se ha producido un error durante el proceso, revise los datos.")
            End If
            ' The spool-mode circuit path refreshes the grid and returns here, so it never reaches
            ' the generic update below.
            llenar_gb_datos_uniones()
            Exit Sub
        End If
        ' Only non-deleted unions are read, so a selected union that is missing from the result is
        ' neither updated nor inserted.
        tabla_actualizar = func.Consulta_datatable("SELECT id_union, " & trozo_valor & " FROM gstpr_wm_uniones WHERE 
f_eliminar IS NULL AND id_union IN (" & text_uniones & ");")
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            ' Each entry maps the union id to its current tramo or circuit value, read before
            ' anything is written.
            hsh.Add(row.Item("id_union"), row.Item(trozo_valor))
            dt_hash.Add(hsh)
        Next
        Dim lista_array_uniones_en_tabla As New List(Of String)
        ' Tramo actual de cada union, capturado ANTES del update.
        Dim tramosPrevios As New Dictionary(Of String, Integer)
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                'uniones ya existentes en la tabla
                Dim hsh As New Hashtable
                hsh.Add("id_union", h.Key)
                hsh.Add(trozo_valor, text_valores_localizaciones)
                hsh.Add("e_crear", _auth_id)
                hsh.Add("f_crear", Now)
                lista_hash_upd.Add(hsh)
                lista_array_uniones_en_tabla.Add(h.Key)

                ' Guardar tramo previo si viene en el dt (trozo_valor = id_tramo)
                If trozo_valor = "id_tramo" AndAlso h.Value IsNot Nothing AndAlso
                   Not IsDBNull(h.Value) Then
                    Dim previo As Integer
                    If Integer.TryParse(Convert.ToString(h.Value), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, previo) AndAlso previo > 0 Then
                        ' Only positive numeric tramos are remembered. A union with no tramo, or a
                        ' value of zero, has no entry and therefore no previous tramo for the
                        ' recalculation.
                        tramosPrevios(Convert.ToString(h.Key)) = previo
                    End If
                End If
            Next
        Next
        Dim insertado_actualizado As Integer = 0
        If lista_hash_upd.Count <> 0 Then
            ' All selected rows get the same value, comma-joined if several location buttons were
            ' selected.
            insertado_actualizado = func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_uniones", "id_union")
        End If
        If lista_hash_upd.Count <> 0 And insertado_actualizado <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
            If trozo_valor = "id_tramo" Then
                Dim idTramoN As Integer
                ' If the value is not a single integer, TryParse leaves idTramoN at 0, and that 0
                ' is what the inheritance and the recalculation receive.
                Integer.TryParse(If(text_valores_localizaciones, "").Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idTramoN)
                If CircuitoSpoolAsignacion.EsModoSpool(_asunto) Then
                    ' Circuit inheritance from the new tramo happens only in spool mode, and it
                    ' runs before the stage recalculation.
                    CircuitoSpoolAsignacion.HeredarCircuitoAlCambiarTramo(lista_id_uniones, idTramoN, _auth_id)
                End If
                ' The recalculation receives the previous tramos captured before the update
                ' together with the new tramo id.
                SpoolEtapasRecalc.RecalcularPorCambioSpool(lista_id_uniones, tramosPrevios, idTramoN, _auth_id)
            End If
        ElseIf lista_hash_upd.Count <> 0 And insertado_actualizado = 0 Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
        llenar_gb_datos_uniones()
    End Sub
    ''' <summary>
    ''' Adds the union of a double-clicked grid row to the current button selection. The selection
    ''' grows and is never cleared here.
    ''' </summary>
    Public Sub marcar_uniones_desde_dgw(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dgw As New DataGridView
        dgw = sender
        Dim tlp_buttones_uniones As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_buttones_uniones = ctr
                Exit For
            End If
        Next
        ' A double click on the column header (RowIndex -1) is ignored; the union panel lookup
        ' above has already run by then.
        If e.RowIndex < 0 Then Exit Sub
        Dim id_uniones As String = dgw.Rows(e.RowIndex).Cells("id_union").Value
        For Each ctr In func.ObtenerControles(Of Button)(tlp_buttones_uniones)
            Dim btt As New Button
            btt = ctr
            ' The grid row is matched against the id taken from the button Text, and the mark is
            ' stored in AccessibleDescription.
            If func.id_dato(btt.Text) = id_uniones Then
                ' The green colour is only the visible cue; the other handlers read the
                ' AccessibleDescription value set on the next line.
                btt.BackColor = Color.PaleGreen
                btt.AccessibleDescription = "1"
            End If
        Next
    End Sub
    ''' <summary>
    ''' Wires click handlers onto the buttons of a freshly built panel according to the group box
    ''' Name. The selection-panel group box gets single selection only, the configuration group box
    ''' also gets llenar_gb_valores, and gb_uniones_uni or any unmatched name gets nothing.
    ''' </summary>
    Public Function agregar_eventos_button_btt(gb As GroupBox)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_btt As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb)
            ' Without Exit For, the last panel tagged "BTT" is kept; the named-panel searches
            ' below then override it for the two handled cases.
            If ctr.Tag = "BTT" Then
                tlp_btt = ctr
            End If
        Next
        Select Case gb.Name
            Case "gb_configurar_uniones"
                For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctr.Name = "tlp_configurar" Then
                        tlp_btt = ctr
                    End If
                Next
                For Each ctr In func.ObtenerControles(Of Button)(tlp_btt)
                    Dim btt As New Button
                    btt = ctr
                    AddHandler btt.Click, AddressOf func.seleccionar_boton_unico_groupbox
                    AddHandler btt.Click, AddressOf llenar_gb_valores
                Next
            ' An empty case, so union buttons receive no handlers here.
            Case "gb_uniones_uni"
            Case "gb_seleccionar_ubicación_uniones"
                For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctr.Name = "tlp_seleccionar_ubicación" Then
                        tlp_btt = ctr
                    End If
                Next
                For Each ctr In func.ObtenerControles(Of Button)(tlp_btt)
                    Dim btt As New Button
                    btt = ctr
                    AddHandler btt.Click, AddressOf func.seleccionar_boton_unico_groupbox
                Next
        End Select

    End Function

    ''' <summary>
    ''' Opens the union configurator for this isometric. If one is already open it only brings it to
    ''' the front; otherwise it checks the form permission and creates a new instance with the
    ''' context, permissions and isometric copied in.
    ''' </summary>
    Public Sub abrir_configurador_uniones(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim configurador_uniones As New Configurador_uniones()
        Dim confirmacion As Boolean = False
        For Each form As Form In Application.OpenForms
            ' Forms are matched by Name, and the last matching open form is the one that gets
            ' focus.
            If form.Name = "Configurador_uniones" Then
                confirmacion = True
                configurador_uniones = DirectCast(form, Configurador_uniones)
            End If
        Next
        Dim conf_isometricos As New Form
        For Each form As Form In Application.OpenForms
            If form.Name = "Gestion_Uniones" Then
                conf_isometricos = form
                Exit For
            End If
        Next
        If confirmacion = True Then
            configurador_uniones.Focus()
        Else
            'Miramos si tiene los permisos necesarios
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_configurador_uniones", Me) = False Then Exit Sub
            ' The permission check runs only when a new instance is created, not when an existing
            ' one is refocused.
            configurador_uniones = New Configurador_uniones()
            configurador_uniones._auth_id = _auth_id
            PermissionGuard.PropagarPermisos(configurador_uniones, _permisos, _permisos_cptcn)
            configurador_uniones._asunto = _asunto
            configurador_uniones.id_isometrico = id_isometrico
            configurador_uniones._id_cliente = _id_cliente
            configurador_uniones.Show()
            configurador_uniones.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Clears the selected characteristic's column, by writing an empty string, on the existing
    ''' general-characteristics rows of the selected unions. Unions with no row are left alone, and
    ''' no new rows are created.
    ''' </summary>
    Public Sub eliminar_caracteristica(sender As Button, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        'Necesitamos obtener las uniones, las caracteristicas y el valor
        'Obtenemos las uniones seleccionadas
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        'Obtenemos las caracteristicas seleccionadas
        Dim tlp_caracteristicas As New TableLayoutPanel
        Dim lista_id_caracteristicas As New List(Of String)

        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_configurar_uniones)
            If ctr.Tag = "BTT" Then
                tlp_caracteristicas = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_caracteristicas)
            Dim btn As New Button
            btn = ctr
            If btn.Tag = 1 Then
                lista_id_caracteristicas.Add(func.id_dato(btn.Text))
            End If
        Next
        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        ElseIf lista_id_caracteristicas.Count = 0 Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        End If
        'Empezamos las agrupaciones
        Dim text_uniones As String = String.Join(",", lista_id_uniones)
        Dim text_id_caracteristicas As String = String.Join(",", lista_id_caracteristicas)
        ' As in guardar_caracteristica, the cod_caracteristica read here is used as the column
        ' name.
        Dim dato_characteristica As String = func.Consulta_string("SELECT cod_caracteristica FROM gstpr_wm_caracteristicas WHERE id_caracteristica IN (" & text_id_caracteristicas & ")", "cod_caracteristica")
        Dim tabla_actualizar As New DataTable
        tabla_actualizar = func.Consulta_datatable("SELECT id_datos_caracteristicas_union, id_union, " & dato_characteristica & " FROM gstpr_wm_datos_caracteristicas_union_generales WHERE 
f_eliminar IS NULL AND id_union IN (" & text_uniones & ");")
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            hsh.Add(row.Item("id_datos_caracteristicas_union"), row.Item("id_union"))
            dt_hash.Add(hsh)
        Next
        Dim lista_array_uniones_en_tabla As New List(Of String)
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                'uniones ya existentes en la tabla
                Dim hsh As New Hashtable
                hsh.Add("id_datos_caracteristicas_union", h.Key)
                hsh.Add("id_union", h.Value)
                hsh.Add(dato_characteristica, "")
                hsh.Add("e_crear", _auth_id)
                hsh.Add("f_crear", Now)
                lista_hash_upd.Add(hsh)
                lista_array_uniones_en_tabla.Add(h.Value)
            Next
        Next
        Dim insertado_actualizado As Integer = 0
        If lista_hash_upd.Count <> 0 Then
            insertado_actualizado = func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_datos_caracteristicas_union_generales", "id_datos_caracteristicas_union")
        End If
        ' A zero result shows no message; the grid is refreshed in either case.
        If lista_hash_upd.Count <> 0 And insertado_actualizado <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
        End If
        llenar_gb_datos_uniones()
    End Sub
    ''' <summary>
    ''' Copies the general characteristics of the first selected union into the shared
    ''' Globales.hsh_copiar_union. Because the copy lives in Globales rather than in this form, it
    ''' remains available for pasting afterwards.
    ''' </summary>
    Private Sub copiar_union(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        ' With no union selected, the id stays -1, the query returns no row, and the copy ends up
        ' empty; pegar_union then reports that there is nothing to copy.
        Dim id_union As Integer = -1
        Dim tlp_uniones As New TableLayoutPanel
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                ' Only the first marked button is used, even when several unions are selected.
                id_union = func.id_dato(btn.Text)
                Exit For
            End If
        Next
        Dim table As New DataTable
        table = func.Consulta_datatable("SELECT g.diametro, g.tipo_union, g.zona_trabajo, g.`schedule`, g.rating, g.material, g.union_critica, g.tipo_conexion, g.tie_in, g.num_pernos, g.peso, g.unidad_medida, g.cod_especificacion
 FROM gstpr_wm_datos_caracteristicas_union_generales as g WHERE f_eliminar IS NULL AND id_union = " & id_union)
        ' The previous copy is cleared before reading, so a failed or empty copy never leaves
        ' stale values behind.
        Globales.hsh_copiar_union.Clear()
        Dim hsh As New Hashtable
        For Each item As DictionaryEntry In func.crear_hashtable_desde_dt(table)
            ' NULL columns are not copied, so the paste rows carry only the columns that had a
            ' value in the source union.
            If Not IsDBNull(item.Value) Then
                Globales.hsh_copiar_union.Add(item.Key, item.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pastes the copied characteristics onto every selected union. Unions with an existing
    ''' non-deleted general-characteristics row are updated through that row's id, and the others
    ''' get a new row. The success message is shown without checking the helpers' results.
    ''' </summary>
    Private Sub pegar_union(sender As Object, e As EventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        'Tabla de ids de la tabla gstpr_wm_datos_caracteristicas_union_generales
        If Globales.hsh_copiar_union.Count = 0 Then
            ' The copy is checked before the selection, so an empty copy is reported even when no
            ' union is selected.
            MsgBox("No hay valores para copiar. Proceso cancelado")
            Exit Sub
        ElseIf lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        End If
        Dim string_uniones As String = String.Join(",", lista_id_uniones)
        Dim tabla_update As New DataTable
        tabla_update = func.Consulta_datatable("SELECT id_datos_caracteristicas_union, id_union FROM gstpr_wm_datos_caracteristicas_union_generales WHERE 
f_eliminar IS NULL AND id_union IN (" & string_uniones & ");")

        Dim lista_hash_upd_nueva As New List(Of Hashtable)
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_update.Rows
            Dim hsh As New Hashtable
            hsh.Add(row.Item("id_datos_caracteristicas_union"), row.Item("id_union"))
            dt_hash.Add(hsh)
        Next
        Dim lista_id_uniones_existentes As New List(Of String)
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                ' añadimos los ids de las uniones que ya tienen caracteristicas para saber cuáles no tienen
                lista_id_uniones_existentes.Add(h.Value)
            Next
        Next
        'Aquí iremos añadiendo a la lista el contenido de la copia a los nuevos datos. Depende de si existe o si es un update
        For Each id In lista_id_uniones
            If Not IsDBNull(id) Then
                If Not lista_id_uniones_existentes.Contains(id) Then
                    Dim hsh As New Hashtable
                    ' Each union gets its own clone, so adding id_union and the audit keys neither
                    ' changes the shared copy nor collides with keys added for a previous union.
                    hsh = Globales.hsh_copiar_union.Clone
                    hsh.Add("id_union", id)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd_nueva.Add(hsh)
                Else
                    'No hay id, tenemos que buscarlo
                    Dim id_con_caracteristicas As Integer = -1
                    For Each h1 In dt_hash
                        For Each h As DictionaryEntry In h1
                            ' The search keeps the last matching entry, so if a union had more
                            ' than one non-deleted row, the row with the last id read would be
                            ' updated.
                            If h.Value = id Then
                                id_con_caracteristicas = h.Key
                            End If
                        Next
                    Next
                    Dim hsh As New Hashtable
                    hsh = Globales.hsh_copiar_union.Clone
                    hsh.Add("id_datos_caracteristicas_union", id_con_caracteristicas)
                    hsh.Add("id_union", id)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd.Add(hsh)
                End If
            End If
        Next
        If lista_hash_upd.Count <> 0 Then
            func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_datos_caracteristicas_union_generales", "id_datos_caracteristicas_union")
        End If
        If lista_hash_upd_nueva.Count <> 0 Then
            func.insert_multiple_tabla(lista_hash_upd_nueva, "gstpr_wm_datos_caracteristicas_union_generales")
        End If

        MsgBox("El proceso se ha concluido correctamente.")
        llenar_gb_datos_uniones()
    End Sub
    ''' <summary>
    ''' Clears the welding-book flag (sets is_welding_book to 0) on the selected non-deleted unions
    ''' that currently have it set to 1. If none qualify, the result is zero and "Proceso cancelado"
    ''' is shown. The grid is not refreshed.
    ''' </summary>
    Private Sub sacar_union_de_weldingbook(sender As Object, e As EventArgs) Handles bt_sacar_weldingbook.Click
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btt As New Button

        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        End If
        Dim text_uniones As String = String.Join(",", lista_id_uniones)
        Dim trozo_valor As String = "0"
        Dim tabla_actualizar As New DataTable
        tabla_actualizar = func.Consulta_datatable("SELECT id_union, is_welding_book FROM gstpr_wm_uniones WHERE 
f_eliminar IS NULL AND id_union IN (" & text_uniones & ");")
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            hsh.Add(row.Item("id_union"), row.Item("is_welding_book"))
            dt_hash.Add(hsh)
        Next
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                ' Only rows whose flag equals "1" are rewritten, so unions already at 0 are
                ' skipped rather than rewritten.
                If h.Value = "1" Then
                    'uniones ya existentes en la tabla
                    Dim hsh As New Hashtable
                    hsh.Add("id_union", h.Key)
                    hsh.Add("is_welding_book", trozo_valor)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd.Add(hsh)
                End If
            Next
        Next
        Dim insertado_actualizado As Integer = 0
        If lista_hash_upd.Count <> 0 Then
            insertado_actualizado = func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_uniones", "id_union")
        End If
        If insertado_actualizado <> 0 Then
            MsgBox("Proceso realizado")
        Else
            MsgBox("Proceso cancelado")
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the welding-book handler, applied to the is_produccion flag of the selected
    ''' unions.
    ''' </summary>
    Private Sub sacar_union_de_produccion(sender As Object, e As EventArgs) Handles bt_sacar_produccion.Click
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btt As New Button

        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        End If
        Dim text_uniones As String = String.Join(",", lista_id_uniones)
        Dim trozo_valor As String = "0"
        Dim tabla_actualizar As New DataTable
        tabla_actualizar = func.Consulta_datatable("SELECT id_union, is_produccion FROM gstpr_wm_uniones WHERE 
f_eliminar IS NULL AND id_union IN (" & text_uniones & ");")
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            hsh.Add(row.Item("id_union"), row.Item("is_produccion"))
            dt_hash.Add(hsh)
        Next
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                ' As with the welding-book flag, only rows currently set to "1" are rewritten.
                If h.Value = "1" Then
                    'uniones ya existentes en la tabla
                    Dim hsh As New Hashtable
                    hsh.Add("id_union", h.Key)
                    hsh.Add("is_produccion", trozo_valor)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd.Add(hsh)
                End If
            Next
        Next
        Dim insertado_actualizado As Integer = 0
        If lista_hash_upd.Count <> 0 Then
            insertado_actualizado = func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_uniones", "id_union")
        End If
        If insertado_actualizado <> 0 Then
            MsgBox("Proceso realizado")
        Else
            MsgBox("Proceso cancelado")
        End If
    End Sub

    ' Guarda el motivo generico capturado en el groupbox gb_nueva_union
    ' para todas las uniones actualmente seleccionadas.
    Private Sub guardar_motivo_nueva_union(sender As Object, e As EventArgs)
        ' Uses the motive text and the generic motive id from gb_nueva_union. Existing non-deleted
        ' cut-union rows have both overwritten, while unions without such a row get a new one with
        ' is_nueva 1. Afterwards, the tramos of all selected unions are recalculated.
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_id_uniones As New List(Of String)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next
        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As New Button
            btn = ctr
            If btn.AccessibleDescription = 1 Then
                lista_id_uniones.Add(func.id_dato(btn.Text))
            End If
        Next
        If lista_id_uniones.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        End If
        Dim string_uniones As String = String.Join(",", lista_id_uniones)

        ' Recoger el motivo del gb_nueva_union
        Dim tb_motivo As New TextBox
        Dim motivo As String = ""
        For Each ctr In func.ObtenerControles(Of TextBox)(gb_nueva_union)
            If ctr.Name = "tb_motivo" Then
                tb_motivo = DirectCast(ctr, TextBox)
                motivo = tb_motivo.Text
                Exit For
            End If
        Next

        ' Recoger el generico seleccionado del combobox del groupbox gb_nueva_union
        Dim cb As New ComboBox
        Dim cb_generico As String = ""
        For Each ctr In func.ObtenerControles(Of ComboBox)(gb_nueva_union)
            If ctr.Name = "cb_generico" Then
                ' The generic motive is read as the combo's SelectedValue, which is an
                ' id_motivo_nueva_union value.
                cb_generico = DirectCast(ctr, ComboBox).SelectedValue
                Exit For
            End If
        Next

        Dim lista_hash_insert As New List(Of Hashtable)
        Dim lista_hash_upd As New List(Of Hashtable)
        Dim lista_hash_upd_2 As New List(Of Hashtable)

        Dim tabla_actualizar As New DataTable
        tabla_actualizar = func.Consulta_datatable("SELECT id_datos_union_cortada, id_union FROM gstpr_wm_datos_uniones_cortadas WHERE 
f_eliminar IS NULL AND id_union IN (" & string_uniones & ");")
        Dim dt_hash As New List(Of Hashtable)
        For Each row As DataRow In tabla_actualizar.Rows
            Dim hsh As New Hashtable
            hsh.Add(row.Item("id_datos_union_cortada"), row.Item("id_union"))
            dt_hash.Add(hsh)
        Next
        Dim lista_id_uniones_existentes As New List(Of String)
        For Each h1 In dt_hash
            For Each h As DictionaryEntry In h1
                ' Union ids that already have a non-deleted cut-union row, compared as text
                ' against the selected ids below.
                lista_id_uniones_existentes.Add(h.Value)
            Next
        Next

        For Each id In lista_id_uniones
            If Not IsDBNull(id) Then
                If Not lista_id_uniones_existentes.Contains(id) Then
                    Dim hsh As New Hashtable
                    hsh.Add("id_union", id)
                    hsh.Add("motivo", motivo)
                    hsh.Add("id_motivo_nueva_union", cb_generico)
                    hsh.Add("is_nueva", "1")
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_insert.Add(hsh)
                Else
                    Dim id_existente As Integer = -1
                    For Each h1 In dt_hash
                        For Each h As DictionaryEntry In h1
                            If h.Value = id Then
                                id_existente = h.Key
                            End If
                        Next
                    Next
                    Dim hsh As New Hashtable
                    ' Updates are keyed by the cut-union row id, found by scanning dt_hash; the
                    ' last matching entry wins.
                    hsh.Add("id_datos_union_cortada", id_existente)
                    hsh.Add("motivo", motivo)
                    hsh.Add("id_motivo_nueva_union", cb_generico)
                    hsh.Add("e_crear", _auth_id)
                    hsh.Add("f_crear", Now)
                    lista_hash_upd.Add(hsh)
                End If
            End If
        Next

        If lista_hash_upd.Count <> 0 Then
            func.update_insert_select_multiple_tabla(lista_hash_upd, "gstpr_wm_datos_uniones_cortadas", "id_datos_union_cortada")
        End If
        If lista_hash_insert.Count <> 0 Then
            func.insert_multiple_tabla(lista_hash_insert, "gstpr_wm_datos_uniones_cortadas")
        End If
        If lista_hash_upd_2.Count <> 0 Then
            func.update_multiple_campo_definido(lista_id_uniones_existentes, "gstpr_wm_uniones", "is_nueva", "id_union", "1")
        End If
        ' The success message and the recalculation are not conditioned on the helpers' results.
        MsgBox("El proceso se ha concluido correctamente.")
        ' Spool: recalcular los tramos de las uniones.
        SpoolEtapasRecalc.RecalcularTramosPorUniones(lista_id_uniones, _auth_id, "NUEVA_UNION_F")
        llenar_gb_datos_uniones()
    End Sub

    ''' <summary>
    ''' Renames exactly one selected union. The current code is offered as the default, the entry is
    ''' trimmed, and names equal to the current one ignoring case, as well as names already used by
    ''' another non-deleted union of the isometric, are refused. The update runs only after a Yes
    ''' confirmation.
    ''' </summary>
    Private Sub cambiar_nombre_union(sender As Object, e As EventArgs) Handles bt_cambiar_nombre.Click
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_uniones As New TableLayoutPanel
        Dim lista_uniones_seleccionadas As New List(Of Button)
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_uniones_uni)
            If ctr.Tag = "BTT" Then
                tlp_uniones = ctr
                Exit For
            End If
        Next

        For Each ctr In func.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn As Button = DirectCast(ctr, Button)
            If btn.AccessibleDescription = 1 Then
                lista_uniones_seleccionadas.Add(btn)
            End If
        Next

        If lista_uniones_seleccionadas.Count = 0 Then
            MsgBox("No ha seleccionado ninguna unión. Proceso cancelado")
            Exit Sub
        ElseIf lista_uniones_seleccionadas.Count > 1 Then
            ' Renaming needs exactly one marked button; zero or several cancel with different
            ' messages.
            MsgBox("Debe seleccionar solo una unión para modificar su nombre. Proceso cancelado")
            Exit Sub
        End If

        Dim btn_union As Button = lista_uniones_seleccionadas(0)
        Dim id_union As Integer = func.id_dato(btn_union.Text)
        Dim nombre_actual As String = func.Consulta_string("SELECT cod_union FROM gstpr_wm_uniones WHERE id_union = " & id_union, "cod_union")
        Dim nuevo_nombre As String = InputBox("Introduce el nuevo nombre de la unión", "CAMBIAR NOMBRE UNIÓN", nombre_actual)
        ' A Cancel in the InputBox returns an empty string, which exits here without any message.
        If String.IsNullOrWhiteSpace(nuevo_nombre) Then Exit Sub

        nuevo_nombre = nuevo_nombre.Trim()
        ' Example: current "a12" and entry " A12 " trim to "A12", which compares equal ignoring
        ' case, so nothing is written.
        If String.Equals(nuevo_nombre, nombre_actual, StringComparison.OrdinalIgnoreCase) Then
            MsgBox("El nuevo nombre coincide con el actual. No se realizaron cambios.")
            Exit Sub
        End If

        ' Single quotes in the new name are doubled before it is placed in the SQL literal, the
        ' same escaping used for the update below.
        If func.existe_valor_en_tabla("SELECT cod_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico & " AND cod_union = '" & nuevo_nombre.Replace("'", "''") & "';") Then
            MsgBox("Ya existe una unión con ese nombre en el isométrico. Proceso cancelado")
            Exit Sub
        End If

        Dim respuesta As MsgBoxResult = MsgBox("Va a cambiar el nombre de la unión " & nombre_actual & " por " & nuevo_nombre & ". ¿Quiere continuar?", MsgBoxStyle.YesNo)

        If respuesta = MsgBoxResult.Yes Then
            ' Only cod_union changes; the union id and every row that references it stay as they
            ' were.
            func.ejecutar_update("UPDATE gstpr_wm_uniones SET cod_union = '" & nuevo_nombre.Replace("'", "''") & "' WHERE id_union = " & id_union)
            MsgBox("Nombre de unión actualizado correctamente.")
            llenar_gb_datos_uniones()
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole screen. It loads the contract's characteristic group, maximizes the window,
    ''' and builds the union panel and titles and the location panel. It then replaces the
    ''' placeholder configuration panel with the characteristic list, wires the action buttons,
    ''' builds the new-union controls and finally fills the data grid.
    ''' </summary>
    Private Async Sub Gestion_Uniones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim func_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        ' The contract's id_grupo_tu becomes id_grupo_caracteristica, which crear_tlp_valores
        ' later substitutes into characteristic filters.
        Me.id_grupo_caracteristica = func.Consulta_string("SELECT id_grupo_tu FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ";", "id_grupo_tu")
        Dim txt_desplegable_c As String = ""
        Dim txt_buscador_c As String = ""
        'CREAMOS EL TLP UNIONES.
        Dim tlp_configuracion As New TableLayoutPanel
        Dim tlp_principal As New TableLayoutPanel
        Me.WindowState = FormWindowState.Maximized

        'TLP DE UNIONES
        Dim tlp_uniones As TableLayoutPanel
        ' crear_tlp_uniones first removes any panel already inside gb_uniones_uni, so the one
        ' added below is the only union panel.
        tlp_uniones = crear_tlp_uniones(id_isometrico)
        'Obtenemos el código de isometrico
        Dim cod_isometrico As String = ""
        cod_isometrico = func.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
        Me.Text = "Gestion Uniones " & cod_isometrico
        gb_uniones_uni.Text = "Seleccionar Uniones del Isométrico " & cod_isometrico

        gb_uniones_uni.Controls.Add(tlp_uniones)

        'TLP LOCALIZACÓN
        Dim tlp_localización As TableLayoutPanel
        tlp_localización = Me.crear_tlp_localizacion()
        gb_localizacion.Controls.Add(tlp_localización)
        'Obtenemos el tlp sin caracteristicas, para borrarlo
        For Each ctr In func.ObtenerControles(Of TableLayoutPanel)(gb_configurar_uniones)
            tlp_configuracion = ctr
            ' Only the first panel in gb_configurar_uniones is removed before the characteristic
            ' list is added.
            gb_configurar_uniones.Controls.Remove(tlp_configuracion)
            Exit For
        Next
        Dim tlp_onfigurar As New TableLayoutPanel
        ' Lists the characteristics with id_elemento_general 3 and id_tipo_caracteristica 1, 3 or
        ' 4, in their configured order; crear_tlp_valores accepts the same types.
        txt_desplegable_c = "SELECT id_caracteristica as id, cod_caracteristica as cod FROM gstpr_wm_caracteristicas WHERE id_elemento_general = 3 AND id_tipo_caracteristica IN (1,3,4) ORDER BY orden;"
        txt_buscador_c = "SELECT id_caracteristica as id, cod_caracteristica as cod FROM gstpr_wm_caracteristicas WHERE id_elemento_general = 3 AND id_tipo_caracteristica IN (1,3,4) AND cod_caracteristica LIKE '%XXX%' ORDER BY orden;"
        tlp_onfigurar = func_crear.generar_tlp_completo_sin_acciones("", 5, 11, 1, txt_desplegable_c, 6, "tlp_configurar", 30, 12, txt_buscador_c)
        ' Each characteristic button gets single selection first and then the values panel
        ' rebuild, in that order.
        For Each ctr In func.ObtenerControles(Of Button)(tlp_onfigurar)
            Dim btt As New Button
            btt = ctr
            AddHandler btt.Click, AddressOf func.seleccionar_boton_unico_groupbox
            AddHandler btt.Click, AddressOf llenar_gb_valores
        Next
        gb_configurar_uniones.Controls.Add(tlp_onfigurar)
        ' These action buttons are wired here once; bt_sacar_weldingbook, bt_sacar_produccion and
        ' bt_cambiar_nombre are connected through Handles clauses instead.
        AddHandler bt_guardar_valores.Click, AddressOf guardar_caracteristica
        AddHandler bt_guardar_ubicacion.Click, AddressOf guardar_ubicacion
        AddHandler bt_configurador.Click, AddressOf abrir_configurador_uniones
        AddHandler bt_eliminar_opciones.Click, AddressOf eliminar_caracteristica
        AddHandler bt_copiar.Click, AddressOf copiar_union
        AddHandler bt_pegar.Click, AddressOf pegar_union

        ' GROUPBOX NUEVA UNION - checkbox + motivo + generico
        Dim tlp_nueva_union As New TableLayoutPanel
        tlp_nueva_union = func_crear.crear_tlp(6, 2, "tlp_nueva_union", 0)

        ' Checkbox de union generada durante la ejecucion
        Dim ck_nueva_union As New CheckBox
        ' The names ck_nueva, tb_motivo and cb_generico are how añadir_union and
        ' guardar_motivo_nueva_union find these controls, so they must stay unchanged.
        ck_nueva_union = func.crear_cuadro_herramienta(6, "ck_nueva", "Union generada durante ejecución", 0, 1)
        ck_nueva_union.TextAlign = ContentAlignment.MiddleLeft

        ' Motivo
        Dim tb_motivo_nueva_union As New TextBox
        tb_motivo_nueva_union = func.crear_cuadro_herramienta(2, "tb_motivo", "", 0, 1)
        Dim lb_motivo As New Label
        lb_motivo = func.crear_cuadro_herramienta(4, "lb_motivo", "Motivo", 0, 1)

        Dim lb_generico As New Label
        lb_generico = func.crear_cuadro_herramienta(4, "lb_generico", "Generico", 0, 1)
        Dim cb_generico_nueva_union As New ComboBox
        cb_generico_nueva_union = func.crear_cuadro_herramienta(1, "cb_generico", "", 0, 1)
        Dim tabla_generico As New DataTable
        tabla_generico = func.Consulta_datatable("SELECT * FROM DodoM_motivos_genericos_nueva_union WHERE f_eliminar IS NULL")
        ' The combo displays descripcion and returns id_motivo_nueva_union as its SelectedValue.
        func.cargar_combobox2(cb_generico_nueva_union, tabla_generico, "descripcion", "id_motivo_nueva_union")
        Dim g As New Button
        Dim im As String = "actualizar1"
        g.BackgroundImage = My.Resources.ResourceManager.GetObject(im)
        g.BackgroundImageLayout = ImageLayout.Zoom
        g.TextImageRelation = TextImageRelation.ImageAboveText
        ' Saves the current motive and generic motive onto the selected unions.
        AddHandler g.Click, AddressOf guardar_motivo_nueva_union

        ' Layout on the 6-by-2 grid: the check box spans columns 0 to 2 of row 0, the "Generico"
        ' label sits in column 3 and the combo spans columns 4 and 5. Row 1 holds the "Motivo"
        ' label, the text box across columns 1 to 4 and the save button in column 5.
        tlp_nueva_union.Controls.Add(ck_nueva_union, 0, 0)
        tlp_nueva_union.SetColumnSpan(ck_nueva_union, 3)

        tlp_nueva_union.Controls.Add(lb_motivo, 0, 1)
        tlp_nueva_union.Controls.Add(lb_generico, 3, 0)
        tlp_nueva_union.Controls.Add(tb_motivo_nueva_union, 1, 1)
        tlp_nueva_union.SetColumnSpan(tb_motivo_nueva_union, 4)
        tlp_nueva_union.Controls.Add(g, 5, 1)
        tlp_nueva_union.Controls.Add(cb_generico_nueva_union, 4, 0)
        tlp_nueva_union.SetColumnSpan(cb_generico_nueva_union, 2)
        gb_nueva_union.Controls.Add(tlp_nueva_union)
        'Creamos el tlp de datos_union
        llenar_gb_datos_uniones()
    End Sub
End Class
