' Handles several actions on the hours-sheet form: reassigning the client hour type on selected
' summary rows, presetting that type from toggle buttons, deciding whether the plus applies on a
' date, loading an OT breakdown, searching OTs across contracts and soft-deleting a sheet. Buttons
' keep their on/off state in Tag, where 1 means active, and plus_activo reads these tags to
' decide. The dgv_resumen grid is shared: bt_desglose_ot fills it, and the modify handler reads
' id_parte_datos and id_parte from its selected rows.
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    Private Sub bt_modificar_tipo_hora_cliente_Click(sender As Object, e As EventArgs) Handles bt_modificar_tipo_hora_cliente.Click
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_tipo_hora_cliente_empleado = ""
        ' The combo's SelectedValue is the one hour-type id written to every selected row.
        id_tipo_hora_cliente_empleado = cb_tipo_hora_cliente.SelectedValue

        Dim lista_cambio_hcl = New List(Of String)

        Dim id_parte = ""

        If dgv_resumen.SelectedRows.Count > 0 Then
            ' id_parte is overwritten on each pass, so only the last selected row's sheet is
            ' passed to datos_parte_dgv afterwards.
            For Each row In dgv_resumen.SelectedRows
                lista_cambio_hcl.Add(dgv_resumen.Rows(row.index).Cells.Item("id_parte_datos").Value)
                id_parte = dgv_resumen.Rows(row.index).Cells.Item("id_parte").Value
            Next
        End If

        Dim ins_upd As New List(Of Hashtable)


        For Each row In lista_cambio_hcl
            ' Each selected row becomes one hashtable keyed by id_parte_datos, the column named as
            ' the key in the call below, with the new type, the user id and the current time.
            Dim fila As New Hashtable From {
            {"id_parte_datos", row},
            {"id_tipo_hora_cliente", id_tipo_hora_cliente_empleado},
            {"e_crear", _auth_id},
            {"f_crear", Now}
            }
            ins_upd.Add(fila)
        Next
        ' With no selected rows the list stays empty, so nothing is written and only the message
        ' is shown.
        If ins_upd.Count <> 0 Then
            fn.update_insert_select_multiple_tabla(ins_upd, "DodoM_partes_horas_datos", "id_parte_datos")
            datos_parte_dgv(id_parte)
            MsgBox("Se ha modificado el tipo de hora del cliente en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If
    End Sub

    Private Sub cambiar_hcl_nocturna(sender As Object, e As EventArgs) Handles bt_nocturna.Click
        Dim boton As New Button

        ' A Tag of 1 selects the first item starting with one code, and any other Tag selects the
        ' other code. FindString returns -1 when no item matches, which leaves the combo with no
        ' selection.
        Select Case CType(sender, Button).Tag
            Case 1
                cb_tipo_hora_cliente.SelectedIndex = cb_tipo_hora_cliente.FindString("N")
            Case Else
                cb_tipo_hora_cliente.SelectedIndex = cb_tipo_hora_cliente.FindString("EP")
        End Select
    End Sub

    Private Sub cambiar_hcl_reten(sender As Object, e As EventArgs) Handles bt_reten.Click
        Dim boton As New Button

        Select Case CType(sender, Button).Tag
            Case 1
                cb_tipo_hora_cliente.SelectedIndex = cb_tipo_hora_cliente.FindString("ER")
            Case Else
                cb_tipo_hora_cliente.SelectedIndex = cb_tipo_hora_cliente.FindString("EU")
        End Select
    End Sub

    ''' <summary>
    ''' Returns True only when three things hold: the active subasunto's is_incluye_plus_parada is
    ''' not "False", bt_taller's Tag is 0, and fecha falls inside some contract row's plus range
    ''' with both ends included. As a side effect, bt_plus's Tag and colour are set to match the
    ''' result.
    ''' </summary>
    Public Function plus_activo(fecha As String, id_asunto_nuevo As Integer) As Boolean
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim marcar As Boolean = False
        Dim dt As New DataTable
        dt = fn.Consulta_datatable("SELECT DATE_FORMAT(f_inicio_plus,'%Y-%m-%d') as f_inicio_plus, DATE_FORMAT(f_fin_plus,'%Y-%m-%d') as f_fin_plus FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto_nuevo)
        Dim pl = False


        Dim id_subasunto As Integer
        ' The first button in gb_subasuntos with Tag 1 supplies the subasunto. If none is active,
        ' id_subasunto stays 0.
        For Each contro In fn.ObtenerControles(Of Button)(gb_subasuntos)
            Dim boton As Button = New Button
            boton = contro

            If boton.Tag = 1 Then
                id_subasunto = fn.id_dato(boton.Text)
                Exit For
            End If
        Next
        ' Any returned text other than exactly "False" counts as the plus being included.
        If fn.Consulta_string("SELECT is_incluye_plus_parada FROM subasuntos WHERE id_subasunto = " & id_subasunto, "is_incluye_plus_parada") <> "False" Then
            pl = True
        End If

        Dim taller As Boolean = False
        Dim boton_taller As Integer
        For Each contro In fn.ObtenerControles(Of Button)(gb_tipos_especiales)
            Dim boton As Button = New Button
            boton = contro

            If boton.Name = "bt_taller" Then
                boton_taller = boton.Tag
            End If
        Next
        ' boton_taller starts at 0, so taller is also True when no bt_taller button is found.
        If boton_taller = 0 Then
            taller = True
        End If


        For Each row In dt.Rows
            ' A null start or end becomes MinValue, and the check below then skips that contract
            ' row.
            Dim fi_p As Object = IIf(Not IsDBNull(row("f_inicio_plus")), row("f_inicio_plus"), DateTime.MinValue)
            Dim ff_p As Object = IIf(Not IsDBNull(row("f_fin_plus")), row("f_fin_plus"), DateTime.MinValue)

            If fi_p <> DateTime.MinValue And ff_p <> DateTime.MinValue Then
                ' ini and fin are day counts from fecha to the range start and end. A start 3 days
                ' earlier gives ini -3, and an end 2 days later gives fin 2, so the day is marked.
                ' An end the day before gives fin -1, so it is not marked.
                Dim ini As Integer = DateDiff(DateInterval.Day, DateTime.Parse(fecha), DateTime.Parse(fi_p))
                Dim fin As Integer = DateDiff(DateInterval.Day, DateTime.Parse(fecha), DateTime.Parse(ff_p))
                If ini <= 0 And fin >= 0 And pl = True And taller = True Then
                    marcar = True
                End If

            End If
        Next
        ' bt_plus follows the same Tag convention as the other toggle buttons: 1 with a green
        ' colour when active, 0 otherwise.
        If marcar = True Then
            bt_plus.Tag = 1
            bt_plus.BackColor = Color.PaleGreen
        Else
            bt_plus.Tag = 0
            bt_plus.BackColor = SystemColors.Control
        End If
        Return marcar


    End Function
    Private Sub asignar_plus(sender As Object, e As EventArgs)
        ' Re-evaluates the plus for the date currently in dtp_fecha and the form's _asunto.
        plus_activo(Me.dtp_fecha.Value.ToString("yyyy-MM-dd"), _asunto)
    End Sub
    Private Sub tlp_resumen_hr_hcl_Paint(sender As Object, e As PaintEventArgs) Handles tlp_resumen_hr_hcl.Paint

    End Sub

    Private Sub bt_desglose_ot_Click(sender As Object, e As EventArgs) Handles bt_desglose_ot.Click
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fm As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtResumen As New DataTable

        Dim fecha As String = dtp_fecha.Value.ToString("yyyy-MM-dd")
        Dim id_ot_linea As Integer
        Dim box_cod_ot As New TextBox
        ' The OT id comes from tb_orden_trabajo through id_dato. If that box is absent,
        ' id_ot_linea stays 0.
        For Each contro In fn.ObtenerControles(Of TextBox)(tlp_orden_trabajo)
            If contro.Name = "tb_orden_trabajo" Then
                box_cod_ot = contro
                id_ot_linea = fn.id_dato(box_cod_ot.Text)
                Exit For
            End If
        Next
        ' Sums hcl per date and employee name for this OT on the chosen day. The category comes
        ' from the employee's client-category assignment within the current asunto.
        dtResumen = fn.Consulta_datatable("SELECT
p.fecha,
o.cod_ot,
d.grabar_cliente,
c.categoria_cliente as categoria,
e.cod_empleado,
CONCAT(e.apellidos,', ',e.nombre) as nombre,
sum(d.hcl) as horas
FROM DodoM_partes_horas_datos as d 
LEFT JOIN DodoM_partes_horas as p on p.id_parte=d.id_parte and p.f_eliminar IS NULL
LEFT JOIN empleados as e on e.cod_empleado=d.cod_empleado
LEFT JOIN DodoM_ots as o on o.id_ot=d.id_ot and o.f_eliminar IS NULL
LEFT JOIN (SELECT c.cod_empleado, l.categoria_cliente FROM DodoM_categoria_cliente_asunto as c LEFT JOIN gstpr_prod_categorias_clientes as l 
on l.id_categoria_cliente=c.id_categoria_cliente WHERE c.id_categoria_cliente AND c.f_eliminar IS NULL AND c.id_asunto = " & _asunto & ") as c on c.cod_empleado=d.cod_empleado 
WHERE d.id_ot= " & id_ot_linea & " and p.fecha='" & fecha & "' and d.f_eliminar IS NULL
GROUP BY p.fecha, nombre")


        Dim BS As New BindingSource()

        dgv_resumen.DataSource = Nothing
        BS.DataSource = dtResumen
        dgv_resumen.DataSource = BS
        dgv_resumen.AllowUserToAddRows = False
    End Sub

    Private Sub buscar_ot_en_contratos(sender As Object, e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button

        bt = sender

        Dim cod_ot = ""
        ' The search text is read from a tb_buscar_ot box among the clicked button's siblings, so
        ' the handler depends on where the button sits, not on a fixed control.
        For Each contro In fn.ObtenerControles(Of TextBox)(bt.Parent)
            If contro.Name = "tb_buscar_ot" Then
                Dim box_cod_ot = New TextBox
                box_cod_ot = contro
                cod_ot = box_cod_ot.Text
                Exit For
            End If
        Next
        ' A missing text becomes empty, which matches every OT. Backslashes and quotes are doubled
        ' so the text stays inside the LIKE literal.
        Dim cod_ot_sql As String = If(cod_ot, "").Replace("\", "\\").Replace("'", "''")
        Dim dt As New DataTable
        dt = fn.Consulta_datatable("SELECT 
o.id_ot,
a.asunto,
o.cod_ot,
o.indice,
d.descripcion as descripcion_ot,
o.ot_tnp
FROM DodoM_ots as o 
LEFT JOIN asuntos as a ON a.id_asunto=o.id_asunto
LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=o.id_ot
WHERE o.cod_ot LIKE '%" & cod_ot_sql & "%' AND o.f_eliminar IS NULL GROUP BY o.id_ot
ORDER BY cod_ot ASC;")
        ' The result form gets the query table and this form as its caller, and it is opened only
        ' when the permission check passes.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_resultado_ot_por_contrato", Me) Then
            Dim form_result_ot As New Resultado_ot_por_contrato With {._asunto = _asunto, .dt = dt, ._auth_id = _auth_id, ._id_cliente = _id_cliente, ._permisos = _permisos, ._permisos_cptcn = _permisos_cptcn, .formllamador = Me}
            form_result_ot.Show()

            ' After Show, the first open form with that name is brought to the front.
            For Each frm As Form In Application.OpenForms
                If frm.Name = "Resultado_ot_por_contrato" Then
                    frm.Activate()
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Private Sub bt_eliminar_parte_Click(sender As Object, e As EventArgs) Handles bt_eliminar_parte.Click
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_parte As Integer
        ' Every text box in gb_parte_trabajo is parsed, and the last one read sets id_parte.
        For Each contro In fn.ObtenerControles(Of TextBox)(Me.gb_parte_trabajo)
            Dim box = New TextBox
            box = contro
            id_parte = fn.id_dato(box.Text)
        Next
        Dim nobita = fn.Consulta_string("SELECT id_parte_nobita FROM DodoM_partes_horas 
WHERE f_eliminar IS NULL AND id_parte = " & id_parte & ";", "id_parte_nobita")
        ' A sheet whose id_parte_nobita is not empty is refused before any confirmation.
        If nobita <> "" Then
            MsgBox("el parte se ha subio ha nobita, no puede eliminarlo. Proceso cancelado")
            Exit Sub
        End If

        ' Any answer other than No goes ahead. Deletion is soft: the header and its detail rows
        ' get f_eliminar and e_eliminar, and rows already deleted are left untouched.
        If MsgBox("Va a eliminar el parte seleccionado, desea continuar?", vbYesNo) <> vbNo Then
            fn.ejecutar_update("UPDATE DodoM_partes_horas SET f_eliminar = Now(), 
e_eliminar = " & _auth_id & " WHERE f_eliminar IS NULL AND id_parte = " & id_parte & ";")
            fn.ejecutar_update("UPDATE DodoM_partes_horas_datos SET f_eliminar = Now(), 
e_eliminar = " & _auth_id & " WHERE f_eliminar IS NULL AND id_parte = " & id_parte & ";")
        End If

    End Sub
End Class
