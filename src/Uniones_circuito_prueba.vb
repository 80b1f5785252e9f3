''' <summary>
''' Shows the unions of one isometric and lets the user assign the marked ones to the circuit in
''' _id_circuito, or detach them from any circuit. The caller must set _asunto, _auth_id,
''' _id_cliente, _id_isometrico and _id_circuito before the form loads, with -1 in either id meaning
''' nothing was selected. Load builds a group box holding a table named "tlp_uniones". Both action
''' buttons find that table by name, collect its buttons whose Tag is 1 and turn each button's text
''' into a union id. They then send one Hashtable per union to update_insert_select_multiple_tabla
''' on gstpr_wm_uniones, keyed by id_union. The form closes after every outcome, and also when it
''' loses focus.
''' </summary>
Public Class Uniones_circuito_prueba
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _id_isometrico As Integer
    Public _id_circuito As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public texto_remesa As String
    Public orden As Integer = 0
    Public repetir_produccion As Integer = -1
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Private Sub Uniones_circuito_prueba_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim cod_isometrico As String = ""
        Dim consulta_isometrico As String = ""
        ' The circuit is checked first, so when both ids are -1 only the circuit message appears.
        ' Me.Close does not leave the sub, so the code below still runs.
        If _id_circuito = -1 Then
            MsgBox("No ha seleccionado circuito. Proceso cancelado.")
            Me.Close()
        ElseIf _id_isometrico = -1 Then
            MsgBox("No ha seleccionado isométrico. Proceso cancelado.")
            Me.Close()
        End If

        ' Only the isometric id filters the union query. The table therefore lists every union of
        ' the isometric, whatever circuit it currently has.
        If _id_isometrico <> -1 Then
            consulta_isometrico = " u.id_isometrico = " & _id_isometrico
            cod_isometrico = funciones.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & _id_isometrico, "cod_isometrico")
            Me.Text = "Uniones del isométrico " & cod_isometrico
            Dim consulta_uniones As String = funciones.texto_consulta_union("", "", consulta_isometrico, 0)
            Dim lista_ids_uniones As New List(Of String)
            lista_ids_uniones = funciones.consulta_lista_string(consulta_uniones)
            Dim gb_uniones As New GroupBox
            gb_uniones = funciones.crear_groupbox_generico("gb_uniones", "Uniones del isométrico " & cod_isometrico, 1)
            Dim tlp_uniones As New TableLayoutPanel
            ' The name "tlp_uniones" set here is the one both button handlers search for, so
            ' renaming it breaks saving and removing.
            tlp_uniones = funciones_tlp.generar_tlp_completo_sin_acciones("1", 35, 11, 1, consulta_uniones, 4, "tlp_uniones", 30, 12, consulta_uniones)
            gb_uniones.Controls.Add(tlp_uniones)
            ' The group box starts at cell 0,0 of the designer table and spans 5 columns and 8
            ' rows.
            tlp_uniones_circuito_prueba.Controls.Add(gb_uniones, 0, 0)
            tlp_uniones_circuito_prueba.SetColumnSpan(gb_uniones, 5)
            tlp_uniones_circuito_prueba.SetRowSpan(gb_uniones, 8)
        Else
            Me.Close()
        End If


    End Sub

    Private Sub Bt_cancelar_Click(sender As Object, e As EventArgs) Handles bt_cancelar.Click
        Me.Close()
    End Sub


    Private Sub bt_guardar_Click(sender As Object, e As EventArgs) Handles bt_guardar.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btn_repetir_p As New Button
        btn_repetir_p = sender

        Dim tlp_historicos As New TableLayoutPanel
        ' If no panel has that name, tlp_historicos stays an empty new panel. No ids are
        ' collected, updateisoticos stays -1 and the error message is shown.
        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If control.Name = "tlp_uniones" Then
                tlp_historicos = control
                Exit For
            End If
        Next
        Dim botones_uniones_historico As New List(Of Button)
        Dim lista_ids_uniones As New List(Of String)
        For Each control As Control In funciones.ObtenerControles(Of Button)(tlp_historicos)
            Dim btn As New Button
            ' Only buttons whose Tag equals 1 are taken, so the marking made inside the generated
            ' table decides which unions are written. Every other button is skipped.
            If control.Tag = 1 Then
                btn = control
                Dim id_union As String
                id_union = funciones.id_dato(btn.Text)
                lista_ids_uniones.Add(id_union)
            End If
        Next
        Dim lista_hash As New List(Of Hashtable)
        For Each id_union As String In lista_ids_uniones
            ' Each Hashtable is one row update. id_union is the key column named in the call
            ' below, and e_crear and f_crear record the user and the current time.
            Dim hash_union_isometrico As New Hashtable From {
                    {"id_union", id_union},
                    {"id_circuito", _id_circuito},
                    {"e_crear", _auth_id},
                    {"f_crear", Now()}
                    }
            lista_hash.Add(hash_union_isometrico)
        Next
        Dim tabla_union_iso As New DataTable
        Dim updateisoticos As Integer = -1
        Dim ultimoid As Integer = -1
        ' With no marked unions the call is skipped and updateisoticos keeps -1, so the user sees
        ' the error message rather than success.
        If lista_hash.Count <> 0 Then
            updateisoticos = funciones.update_insert_select_multiple_tabla(lista_hash, "gstpr_wm_uniones", "id_union")
        End If
        ' Any return value other than -1 counts as success.
        If updateisoticos <> -1 Then
            MsgBox("Proceso reralizado correctamente.")
            Me.Close()
        Else
            MsgBox("Se ha producido un error. Proceso cancelado.")
            Me.Close()
        End If
    End Sub

    Private Sub bt_quitar_de_circ_Click(sender As Object, e As EventArgs) Handles bt_quitar_de_circ.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btn_repetir_p As New Button
        btn_repetir_p = sender

        Dim tlp_historicos As New TableLayoutPanel
        For Each control As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If control.Name = "tlp_uniones" Then
                tlp_historicos = control
                Exit For
            End If
        Next
        Dim botones_uniones_historico As New List(Of Button)
        Dim lista_ids_uniones As New List(Of String)
        For Each control As Control In funciones.ObtenerControles(Of Button)(tlp_historicos)
            Dim btn As New Button
            If control.Tag = 1 Then
                btn = control
                Dim id_union As String
                id_union = funciones.id_dato(btn.Text)
                lista_ids_uniones.Add(id_union)
            End If
        Next
        Dim lista_hash As New List(Of Hashtable)
        For Each id_union As String In lista_ids_uniones
            ' The same flow as saving, except that the string "Null" is written as id_circuito.
            ' How that string reaches the database depends on update_insert_select_multiple_tabla.
            Dim hash_union_isometrico As New Hashtable From {
                    {"id_union", id_union},
                    {"id_circuito", "Null"},
                    {"e_crear", _auth_id},
                    {"f_crear", Now()}
                    }
            lista_hash.Add(hash_union_isometrico)
        Next
        Dim tabla_union_iso As New DataTable
        Dim updateisoticos As Integer = -1
        Dim ultimoid As Integer = -1
        If lista_hash.Count <> 0 Then
            updateisoticos = funciones.update_insert_select_multiple_tabla(lista_hash, "gstpr_wm_uniones", "id_union")
        End If
        If updateisoticos <> -1 Then
            MsgBox("Proceso reralizado correctamente.")
            Me.Close()
        Else
            MsgBox("Se ha producido un error. Proceso cancelado.")
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Moving focus away from the form closes it, which discards any marked unions that were not
    ''' saved.
    ''' </summary>
    Private Sub Uniones_circuito_prueba_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        Me.Close()
    End Sub
End Class
