Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.Office2010.Excel

Public Class Cambiar_remesa
    ''' <summary>
    ''' These three values are passed to every Funciones instance; _asunto also filters the remesa
    ''' query, and _auth_id is stored as e_crear on each updated row.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String

    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""

    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""

    Public cuenta As Integer = 0
    ''' <summary>
    ''' This is the initial text of txt_remesa, applied at load and again on every rebuild.
    ''' </summary>
    Public texto_remesa As String
    Public orden As Integer = 0

    ''' <summary>
    ''' Each Hashtable should hold an integer under "union" and under "end";
    ''' extraer_datos_cambio_remesa turns each one into one row to update.
    ''' </summary>
    Public lista As New List(Of Hashtable)
    Public repetir_produccion As Integer = -1


    Public todosEmpleados As List(Of String)
    ''' <summary>
    ''' Filled from the remesa query and given to the Empleado autocomplete; it is replaced on each
    ''' rebuild.
    ''' </summary>
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    Private Sub Cambiar_remesa_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_acceso As New GroupBox
        gb_acceso = fc.crear_groupbox_generico("gb_seleccionar_remesas", "", 0)

        Dim tlp_seleccionar_remesas As New TableLayoutPanel
        tlp_seleccionar_remesas = fc.crear_tlp(1, 2, "tlp_seleccionar_remesas", 0)
        ' The panel is created with 2 rows and then redefined as 3. Row 0 is fixed at 30 px for
        ' the text box and row 2 at 90 px for the button. Row 1 uses Percent, so the list box
        ' takes the rest.
        tlp_seleccionar_remesas.RowStyles.Clear()
        tlp_seleccionar_remesas.RowCount = 3
        For id_row = 0 To tlp_seleccionar_remesas.RowCount - 1
            If id_row = 0 Then
                tlp_seleccionar_remesas.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            ElseIf id_row = 2 Then
                tlp_seleccionar_remesas.RowStyles.Add(New RowStyle(SizeType.Absolute, 90))
            Else
                tlp_seleccionar_remesas.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next


        Dim txt_remesa As New TextBox
        Dim lbx_remesa As New ListBox

        txt_remesa = fc.crear_cuadro_herramienta(2, "txt_remesa", "", 0, 1)
        txt_remesa.Text = texto_remesa
        txt_remesa.Font = New Font("arial", 15, FontStyle.Bold)
        tlp_seleccionar_remesas.Controls.Add(txt_remesa, 0, 0)

        lbx_remesa.Name = "lbx_remesa"
        lbx_remesa.Dock = DockStyle.Fill
        lbx_remesa.Visible = False
        tlp_seleccionar_remesas.Controls.Add(lbx_remesa, 0, 1)

        Dim bt_add_remesa As New Button
        bt_add_remesa = fc.crear_cuadro_herramienta(5, "bt_cambiar_remesa", "Cambiar Remesa", 0, 1)
        tlp_seleccionar_remesas.Controls.Add(bt_add_remesa, 0, 2)
        ' MouseClick fires only for mouse clicks, so pressing Enter or Space on the button does
        ' not start the change.
        AddHandler bt_add_remesa.MouseClick, AddressOf boton_cambiar_remesa

        gb_acceso.Controls.Add(tlp_seleccionar_remesas)
        Me.Controls.Add(gb_acceso)

        ' Only rows with a null f_eliminar for the current asunto are listed; _asunto is
        ' concatenated straight into the SQL text.
        Dim consultar_remesas As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = fc.consulta_lista_string(consultar_remesas)

        Dim ep As New Empleado(_asunto, todos_datos, Now)
        AddHandler txt_remesa.TextChanged, AddressOf ep.tb_TextChanged
        AddHandler txt_remesa.Click, AddressOf ep.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf ep.lista_autocomplete_KeyUp
    End Sub

    Public Sub cargar_remesas(txtb As TextBox, lstbx As ListBox)
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim id_empleado As String = ""
        ' The typed text is saved before txtb is disposed; an empty box leaves it as "".
        If txtb.TextLength > 0 Then
            id_empleado = txtb.Text
        End If

        Dim tlp_seleccionar_remesas As New TableLayoutPanel
        ' Takes the first panel with this name. If none is found, the new controls are added to a
        ' fresh panel that is not on the form.
        For Each control As Control In fc.ObtenerControles(Of TableLayoutPanel)(Me)
            If control.Name = "tlp_seleccionar_remesas" Then
                tlp_seleccionar_remesas = control
                Exit For
            End If
        Next

        ' The passed controls are removed and disposed, so the caller must not use them
        ' afterwards.
        tlp_seleccionar_remesas.Controls.Remove(txtb)
        tlp_seleccionar_remesas.Controls.Remove(lstbx)
        txtb.Dispose()
        lstbx.Dispose()

        Dim txt_remesa As New TextBox
        txt_remesa = fc.crear_cuadro_herramienta(2, "txt_remesa", "", 0, 1)
        txt_remesa.Font = New Font("arial", 15, FontStyle.Bold)
        txt_remesa.Text = texto_remesa
        tlp_seleccionar_remesas.Controls.Add(txt_remesa, 0, 0)

        Dim lbx_remesa As New ListBox
        lbx_remesa.Name = "lbx_remesa"
        lbx_remesa.Dock = DockStyle.Fill
        lbx_remesa.Visible = False
        tlp_seleccionar_remesas.Controls.Add(lbx_remesa, 0, 1)


        Dim consultar_remesas As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = fc.consulta_lista_string(consultar_remesas)

        Dim ep As New Empleado(_asunto, todos_datos, Now)
        ' The handlers are attached before the text is restored below, so the Empleado's
        ' TextChanged runs on the saved text.
        AddHandler txt_remesa.TextChanged, AddressOf ep.tb_TextChanged
        AddHandler txt_remesa.Click, AddressOf ep.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf ep.lista_autocomplete_KeyUp


        txt_remesa.ResetText()
        txt_remesa.Text = id_empleado

    End Sub

    Public Async Sub boton_cambiar_remesa(sender As System.Windows.Forms.Button, e As MouseEventArgs)
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim txt_remesa As New TextBox
        Dim id_remesa As Integer = -1
        ' Only the first TextBox named txt_remesa is read; an id of -1 from id_dato is treated as
        ' no remesa chosen.
        For Each control As Control In fc.ObtenerControles(Of TextBox)(Me)
            If control.Name = "txt_remesa" Then
                txt_remesa = control
                id_remesa = fc.id_dato(txt_remesa.Text)
                Exit For
            End If
        Next

        If id_remesa <> -1 Then
            ' The task is awaited, so Close runs after the update and its messages.
            Try
                Await extraer_datos_cambio_remesa(id_remesa)
            Catch ex As Exception
                MsgBox("No se ha podido concluir el proceso." & vbCrLf & ex.Message)
            End Try
        Else
            MsgBox("Proceso cancelado")
        End If
        Me.Close()
    End Sub

    Async Function extraer_datos_cambio_remesa(id_end_remesa As Integer) As Task(Of DataSet)
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim lista_uniones As New List(Of Hashtable)
        Dim lista_nuevos_end_requeridos_no_existen As New List(Of Hashtable)
        If lista.Count > 0 Then
            ' These are declared outside the loop. A Hashtable missing a key therefore reuses the
            ' previous entry's value, or -1 for the first entry.
            Dim id_elemento_union As Integer = -1
            Dim id_elemento_end As Integer = -1
            For i = 0 To lista.Count - 1
                Dim hs_union_end_requerido As New Hashtable
                ' For example, {"union": 12, "end": 3} gives id_elemento_union = 12 and
                ' id_elemento_end = 3.
                For Each obj As DictionaryEntry In lista(i)
                    If obj.Key = "union" Then
                        id_elemento_union = obj.Value
                    ElseIf obj.Key = "end" Then
                        id_elemento_end = obj.Value
                    End If
                Next


                Dim id_end_requerido = fc.id_end_requerido(id_elemento_union, id_elemento_end)
                ' Pairs that pass this check go to lista_uniones and are written. The others build
                ' the same parameters but are only counted, to trigger the warning below.
                If fc.existe_end_requerido_r_i(0, id_end_requerido) Then
                    Dim id_end_requerido_r_i = fc.obtener_id_end_requerido_r_i(id_end_requerido)
                    Dim parametros_union_end_requerido As New Hashtable From {{"id_end_remesa", id_end_remesa}, {"id_end_requerido_r_i", id_end_requerido_r_i}, {"e_crear", _auth_id}, {"f_crear", Now}}
                    lista_uniones.Add(parametros_union_end_requerido)
                Else
                    Dim id_end_requerido_r_i = fc.obtener_id_end_requerido_r_i(id_end_requerido)
                    Dim parametros_union_end_requerido As New Hashtable From {{"id_end_remesa", id_end_remesa}, {"id_end_requerido_r_i", id_end_requerido_r_i}, {"e_crear", _auth_id}, {"f_crear", Now}}
                    lista_nuevos_end_requeridos_no_existen.Add(parametros_union_end_requerido)
                End If
            Next
        End If

        Dim ds As New DataSet
        ' Called even when lista is empty, in which case an empty list is passed.
        ds = Await fc.update_manteniendo_historico(lista_uniones, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "")

        If lista_nuevos_end_requeridos_no_existen.Count > 0 Then
            MsgBox("Hay informes asociados a las uniones que intenta cambiar de remesa. Elimine primero los informes y después cambie de remesa")
        End If

        ' Success needs rows in both tables. And evaluates both sides, so a DataSet with fewer
        ' than two tables throws here, and the caller's Try catches it. For example, 3 rows and 0
        ' rows reports failure.
        If ds.Tables(0).Rows.Count > 0 And ds.Tables(1).Rows.Count > 0 Then
            MsgBox("Proceso realizado")
        Else
            MsgBox("No se ha podido concluir el proceso.")
        End If
        Return ds
    End Function
End Class
