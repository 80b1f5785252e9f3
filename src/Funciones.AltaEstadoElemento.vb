' Creates production elements (isometrics, circuits, joints and sections) from an add button on a
' form, and keeps a status history for each one in a matching state table. `insert` walks up from
' the clicked button to the group box whose Tag gives the element kind. It reads the typed name
' and checks for a live duplicate. After the user confirms, it inserts the row through
' `insert_tabla` and then calls `wm_anadir_estado` to write the element's first status row.
' `wm_anadir_estado` stamps the current status row as deleted and copies it forward with the
' changed states, so older rows remain as deleted history. Both methods rely on the shared
' `_auth_id`, and `insert` also uses `_asunto`.
Imports MySqlConnector
Imports System.Data.OleDb
Partial Public Class Funciones

    ''' <summary>
    ''' In each estado argument, -1 means that state is not being set: a new row gets NULL for it,
    ''' and an existing row keeps its old value and date.
    ''' </summary>
    Public Function wm_anadir_estado(id_elemento As Integer, id_ As Integer, id_estado_activo As Integer, id_estado_fabricacion As Integer,
                                      id_estado_ensayo As Integer, id_estado_suministro As Integer) As String

        Dim sSQL As String = String.Empty
        Dim tabla As String = ""
        Dim id_elemento_text As String = ""
        Dim id_estado_elemento As String = ""
        Dim id_estado_elemtento_existe As Integer = -1

        ' The kind codes 1, 2, 3 and 9 each pick a state table, the element's foreign key column
        ' and the table's own key column, which the SQL below is built from.
        If id_elemento = 1 Then
            tabla = "gstpr_wm_datos_estados_isometrico"
            id_elemento_text = "id_isometrico"
            id_estado_elemento = "id_estado_isometrico"
        ElseIf id_elemento = 2 Then
            tabla = "gstpr_wm_datos_estados_circuito"
            id_elemento_text = "id_circuito"
            id_estado_elemento = "id_estado_circuito"
        ElseIf id_elemento = 3 Then
            tabla = "gstpr_wm_datos_estados_union"
            id_elemento_text = "id_union"
            id_estado_elemento = "id_estado_union"
        ElseIf id_elemento = 9 Then
            tabla = "gstpr_wm_datos_estados_tramo"
            id_elemento_text = "id_tramo"
            id_estado_elemento = "id_estado_tramo"
        End If

        Dim conexion As New Conexion
        ' The connection is opened here only when it is not already open, and it is closed on both
        ' the success path and the error path.
        If Not conexion.IsOpen Then conexion.AbrirConexion()
        Try
            ' A result of -1 is taken to mean the element has no live status row yet, which sends
            ' the code to the plain INSERT branch.
            id_estado_elemtento_existe = existe_estado(tabla, id_estado_elemento, id_elemento_text, id_)
            If id_estado_elemtento_existe <> -1 Then
                ' The current row is stamped deleted before it is copied, and the copy below still
                ' finds it by its key because the SELECT does not filter on f_eliminar.
                sSQL = "UPDATE " & tabla & " SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE " & id_estado_elemento & " = " & id_estado_elemtento_existe
                conexion.ManipuladorDatos(sSQL)

                ' When a state is -1, the INSERT…SELECT emits the column name itself, so the old
                ' value and its date carry over. Example: (2, 57, 1, -1, -1, -1) writes
                ' id_estado_activo = 1 with f_estado_activo = Now() and copies fabricacion and
                ' ensayo, with their dates, from the old row.
                sSQL = "INSERT INTO " & tabla & " (" & id_elemento_text & ",id_estado_activo, id_estado_fabricacion, id_estado_ensayo, f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear) SELECT 
            " & id_ & ", " & IIf(id_estado_activo = -1, "id_estado_activo", id_estado_activo) & ", " & IIf(id_estado_fabricacion = -1, "id_estado_fabricacion", id_estado_fabricacion) & ", 
            " & IIf(id_estado_ensayo = -1, "id_estado_ensayo", id_estado_ensayo) & ", " & IIf(id_estado_activo = -1, "f_estado_activo", "Now()") & ", 
            " & IIf(id_estado_fabricacion = -1, "f_estado_fabricacion", "Now()") & ", " & IIf(id_estado_ensayo = -1, "f_estado_ensayo", "Now()") & ", Now(), " & _auth_id & " FROM 
            " & tabla & " WHERE " & id_estado_elemento & " = " & id_estado_elemtento_existe
                conexion.ManipuladorDatos(sSQL)
            Else
                ' On a first status row, each state passed as -1 becomes NULL together with its
                ' date column.
                sSQL = "INSERT INTO " & tabla & " (" & id_elemento_text & ",id_estado_activo, id_estado_fabricacion, id_estado_ensayo, f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear) VALUES 
            (" & id_ & ", " & IIf(id_estado_activo = -1, "Null", id_estado_activo) & ", " & IIf(id_estado_fabricacion = -1, "Null", id_estado_fabricacion) & ", 
            " & IIf(id_estado_ensayo = -1, "Null", id_estado_ensayo) & ", " & IIf(id_estado_activo = -1, "Null", "Now()") & ", " & IIf(id_estado_fabricacion = -1, "Null", "Now()") & ", 
            " & IIf(id_estado_ensayo = -1, "Null", "Now()") & ", Now(), " & _auth_id & ")"
                conexion.ManipuladorDatos(sSQL)
            End If

            conexion.CerrarConexion()
        Catch exception As Exception
            conexion.CerrarConexion()
            ' Errors are shown in a message box and are not rethrown, so callers continue as if
            ' the call succeeded.
            MsgBox("Error numero: " & Err.Number & Err.Description)
        End Try
    End Function
    ''' <summary>
    ''' Returns the new id, or -1 when the name already exists or `insert_tabla` fails. When the
    ''' name is empty, the user declines, or no isometric is selected, it leaves through `fin`
    ''' without a Return and yields 0.
    ''' </summary>
    Public Function insert(sender As Object, e As System.EventArgs) As Integer
        ' The direct casts assume this nesting: the button sits in a TableLayoutPanel, inside
        ' another TableLayoutPanel, inside the element's GroupBox.
        Dim boton As New Button
        boton = sender

        Dim sSQL As String = String.Empty
        Dim nombre As String


        Dim texto_add As String = ""
        Dim tlp_hijo As New TableLayoutPanel
        tlp_hijo = boton.Parent
        Dim tlp_padre As New TableLayoutPanel
        tlp_padre = tlp_hijo.Parent
        Dim gb As New GroupBox
        gb = tlp_padre.Parent
        Dim form_actual As New Form
        form_actual = gb.FindForm


        Dim gb_padre As New GroupBox
        ' The controls are found by name across the whole form; if several share a name, the last
        ' one found wins.
        For Each objeto As Control In ObtenerControles(Of GroupBox)(form_actual)
            If objeto.Name = "gb_Wproduccion" Then gb_padre = objeto
        Next

        Dim tb_subasunto As New TextBox
        For Each objeto As Control In ObtenerControles(Of TextBox)(form_actual)
            If objeto.Name = "tb_subasunto" Then tb_subasunto = objeto
        Next

        Dim subasunto As Integer = id_dato(tb_subasunto.Text)
        Dim tag = gb.Tag '1:isometrico, 2:circuito, 3:union

        Dim tb_add As New TextBox
        ' The last TextBox in the button's panel is taken as the name input.
        For Each objeto As TextBox In ObtenerControles(Of TextBox)(tlp_hijo)
            tb_add = objeto
        Next
        If IsNothing(tb_add) Or tb_add.Text = "" Then
            MsgBox("no hay datos que procesar. Proceso cancelado")
        Else
            nombre = tb_add.Text
            Dim asunto As Integer = _asunto

            Dim existe As Boolean
            Dim id_asunto As Integer
            Dim id_add As Integer = -1
            Dim t As Integer = 0

            Dim dt As New DataTable
            Dim tabla As String = ""

            ' The column order must match the value order in each Rows.Add call below, with
            ' e_crear and f_crear always first.
            dt.Columns.Add("e_crear")
            dt.Columns.Add("f_crear")
            Dim campo_cod As String
            Select Case tag
                Case 1
                    campo_cod = "cod_isometrico"
                    dt.Columns.Add(campo_cod)
                    dt.Columns.Add("id_asunto")
                    dt.Columns.Add("id_subasunto")
                    tabla = "gstpr_wm_isometricos"
                    dt.Rows.Add(_auth_id, Now, nombre, asunto, subasunto)
                    texto_add = "Se va a crear el isometrico " & nombre & ". ¿Continuar?"
                    id_asunto = asunto

                    ' The duplicate check counts only rows not soft-deleted (f_eliminar IS NULL)
                    ' and is scoped to the same asunto, with the name escaped for MySQL.
                    existe = existe_valor_en_tabla("SELECT " & campo_cod & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_cod & " = '" & MySqlHelper.EscapeString(nombre) & "' AND id_asunto = " & asunto & ";")
                Case 2
                    campo_cod = "cod_circuito"
                    dt.Columns.Add(campo_cod)
                    dt.Columns.Add("id_asunto")

                    tabla = "gstpr_wm_circuitos"
                    dt.Rows.Add(_auth_id, Now, nombre, asunto)
                    texto_add = "Se va a crear el circuito " & nombre & ". ¿Continuar?"
                    id_asunto = asunto

                    existe = existe_valor_en_tabla("SELECT " & campo_cod & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_cod & " = '" & MySqlHelper.EscapeString(nombre) & "' AND id_asunto = " & asunto & ";")
                Case 3
                    Dim id_isometrico As Integer = -1
                    Dim id_circuito As Integer = -1
                    Dim id_tramo As Integer = -1
                    Dim del_circuito As String = ""
                    Dim del_tramo As String = ""
                    ' Sibling group boxes inside gb_Wproduccion are read by Tag; in each one, a
                    ' TextBox's Name carries the selected element's id and its Text carries the
                    ' code. t becomes 1 when anything was selected and is later passed to the
                    ' panel builder.
                    For Each gb_elemento As Control In ObtenerControles(Of GroupBox)(gb_padre)
                        If gb_elemento.Tag = 1 Then
                            For Each tb As TextBox In ObtenerControles(Of TextBox)(gb_elemento)
                                ' An empty isometric box shows a message but the loop goes on, so
                                ' a later box with text can still set the id.
                                If tb.Text = "" Then
                                    MsgBox("Seleccione un isometrico. Proceso cancelado")
                                Else
                                    id_isometrico = tb.Name
                                    texto_add = "Se va a crear la unión " & nombre & ", en el isometrico " & tb.Text
                                    id_asunto = id_isometrico
                                    t = 1
                                End If
                            Next
                        ElseIf gb_elemento.Tag = 2 Then
                            For Each tb As TextBox In ObtenerControles(Of TextBox)(gb_elemento)
                                If tb.Text <> "" Then
                                    id_circuito = tb.Name
                                    del_circuito = ", en el circuito = " & tb.Text
                                    t = 1
                                    Exit For
                                End If
                            Next
                        ElseIf gb_elemento.Tag = 9 Then
                            For Each tb As TextBox In ObtenerControles(Of TextBox)(gb_elemento)
                                If tb.Text <> "" Then
                                    id_tramo = tb.Name
                                    del_tramo = ", en el tramo = " & tb.Text
                                    t = 1
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' The isometric is required; the circuit and the section stay at -1 when they
                    ' are not selected.
                    If id_isometrico = -1 Then GoTo fin
                    campo_cod = "cod_union"
                    dt.Columns.Add(campo_cod)
                    dt.Columns.Add("id_isometrico")
                    dt.Columns.Add("id_circuito")
                    dt.Columns.Add("id_tramo")
                    tabla = "gstpr_wm_uniones"
                    dt.Rows.Add(_auth_id, Now, nombre, id_isometrico, id_circuito, id_tramo)
                    texto_add &= del_circuito & del_tramo & ". ¿Continuar?"

                    ' Joint names are checked for duplicates per isometric, not per asunto.
                    existe = existe_valor_en_tabla("SELECT " & campo_cod & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_cod & " = '" & MySqlHelper.EscapeString(nombre) & "' AND id_isometrico = " & id_isometrico & ";")
                Case 9
                    ' This variable starts at the Integer default of 0, which is why the check
                    ' below tests 0 rather than -1.
                    Dim id_isometrico As Integer
                    For Each gb_elemento As Control In ObtenerControles(Of GroupBox)(gb_padre)
                        If gb_elemento.Tag = 1 Then
                            For Each tb As TextBox In ObtenerControles(Of TextBox)(gb_elemento)
                                If tb.Text = "" Then
                                    MsgBox("Seleccione un isometrico. Proceso cancelado")
                                Else
                                    id_isometrico = tb.Name
                                    texto_add = "Se va a crear el tramo " & nombre & ", en el isometrico " & tb.Text & ". ¿Continuar?"
                                    id_asunto = id_isometrico
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' Without a selected isometric, nothing is inserted and the method exits
                    ' through `fin`.
                    If id_isometrico = 0 Then GoTo fin
                    campo_cod = "cod_tramo"
                    dt.Columns.Add(campo_cod)
                    dt.Columns.Add("id_isometrico")
                    tabla = "gstpr_wm_tramos"
                    dt.Rows.Add(_auth_id, Now, nombre, id_isometrico)

                    existe = existe_valor_en_tabla("SELECT " & campo_cod & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_cod & " = '" & MySqlHelper.EscapeString(nombre) & "' AND id_isometrico = " & id_isometrico & ";")
            End Select

            If existe = True Then
                MsgBox("El nombre que quiere introducir ya existe")
                id_add = -1
            Else
                If MsgBox(texto_add, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Try


                        ' The new row's id comes from `insert_tabla`; -1 marks a failure and skips
                        ' the status row.
                        id_add = insert_tabla(dt, tabla)
                        ' The status row is written with the same Tag code, so the Tag values must
                        ' match the codes that `wm_anadir_estado` accepts.
                        If id_add <> -1 Then
                            'Insert de todos los estados como "activo"
                            wm_anadir_estado(tag, id_add, 1, 1, 1, -1)
                            If tag = 2 Then

                                ' Circuits also get their default faults, keyed by the shared
                                ' `_asunto` and the new circuit id.
                                CircuitoFaltasPredeterminadas.AsegurarEnCircuito(Me, _asunto, id_add, CInt(_auth_id))

                            End If
                        End If

                        ' The element's button panel is rebuilt with id_asunto, which holds the
                        ' asunto for isometrics and circuits and the isometric id for joints and
                        ' sections.
                        gb.Controls.Remove(tlp_padre)
                        tlp_padre = crear_tlp_botones_elemento_genereal(tag, id_asunto, gb, t)
                        gb.Controls.Add(tlp_padre)

                    Catch ex As Exception
                        MsgBox("Error numero: " & Err.Number & Err.Description)
                    End Try
                    ' This runs after the Try block even when the insert raised, so the generic
                    ' buttons are always placed in cell (0,0), spanning four columns.
                    tlp_hijo = crear_tlp_botones_genericos(tag)
                    tlp_padre.Controls.Add(tlp_hijo, 0, 0)
                    tlp_padre.SetColumnSpan(tlp_hijo, 4)
                Else
                    MsgBox("Proceso cancelado")
                    GoTo fin
                End If
                Return id_add


            End If


        End If
' Reached on cancellation or a missing isometric; the Function then returns its default value of
' 0.
fin:
    End Function


End Class
