' Builds the economic-control panel for one or more work orders and places it in cell (0,5) of
' tlp_control_economico. There are two entry points: one takes an order id, which can be widened
' to every order sharing its cod_ot when the compare checkbox is ticked, and the other is a
' handler that uses the equipment named on a clicked button. Both paths check that each id parses
' as a Long and join the ids into a comma list for an IN clause. They then query one grouped row
' per order, copy each row into a Hashtable keyed by column name, and pass the list to
' rellenar_gb_control_economico. The fields _asunto, _auth_id and _id_cliente are shared by every
' Funciones and Consultas helper built here.
Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form


#Region "FUNCIONES DE ACCION"

    ''' <summary>
    ''' Returns True only after the panel is placed. Each early exit returns the Boolean default,
    ''' False: an empty tb_ot, a cod_ot that is not numeric, or an id that is not numeric. The id_ot
    ''' argument is used only when comparison is off.
    ''' </summary>
    Public Function seleccionar_ot_funcion(id_ot As String) As Boolean 'Introducimos el id_ot

        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consul As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim cod_ot As String = ""

        ' Only the first TextBox named tb_ot inside gb_ots is read.
        For Each item In fu.ObtenerControles(Of TextBox)(gb_ots)
            Dim tb_ot As New TextBox 'Introducimos en el textbox una ot
            If item.Name = "tb_ot" Then
                tb_ot = item
                If tb_ot.TextLength = 0 Then

                    Exit Function
                End If
                ' The text needs at least two space-separated tokens, and the second one becomes
                ' cod_ot. For example, "A 1234" gives "1234".
                cod_ot = tb_ot.Text.Split(" ")(1)
                Exit For
            End If
        Next


        Dim ck_comparar As New CheckBox
        Dim ck_comparar_activado As Boolean = False 'Comparar los id_ot con os indices?
        ' Only the first checkbox named ck_comparar_indices decides the mode. If no such checkbox
        ' exists, comparison stays off.
        For Each item In fu.ObtenerControles(Of CheckBox)(gb_ots)
            If item.Name = "ck_comparar_indices" Then
                ck_comparar = item
                If ck_comparar.Checked = True Then
                    ck_comparar_activado = True
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next

        ' With comparison off, these three buttons are enabled. With it on, they keep whatever
        ' state they already had, because no line here disables them.
        Dim bt_actual_comp As New Button
        For Each item In fu.ObtenerControles(Of Button)(Me)
            If item.Name = "bt_actualizar_comprometido" Then
                bt_actual_comp = item
                If ck_comparar_activado = False Then
                    bt_actual_comp.Enabled = True
                    Exit For
                End If
            End If
        Next

        Dim bt_poner_cero_no_eje As New Button
        For Each item In fu.ObtenerControles(Of Button)(Me)
            If item.Name = "bt_poner_a_cero_comprometido_no_ejecutado" Then
                bt_poner_cero_no_eje = item
                If ck_comparar_activado = False Then
                    bt_poner_cero_no_eje.Enabled = True
                    Exit For
                End If
            End If
        Next

        Dim bt_certificacion As New Button
        For Each item In fu.ObtenerControles(Of Button)(Me)
            If item.Name = "bt_certificacion_ot" Then
                bt_certificacion = item
                If ck_comparar_activado = False Then
                    bt_certificacion.Enabled = True
                    Exit For
                End If
            End If
        Next

        Dim cod_ot_numero As Long
        Dim lista_id_ot As New List(Of String) From {}
        ' Comparison off means only the given order is shown. Comparison on replaces it with every
        ' order of the current asunto that has the same cod_ot and is not deleted.
        If ck_comparar_activado = False Then 'Si tenemos comparar activado cargamos todas las ot que tienen el mismo codigo de ot
            lista_id_ot.Add(id_ot)
        Else
            ' cod_ot is parsed only to confirm it is numeric before it is concatenated into the
            ' query text. The original string is what goes into the SQL.
            If Not Long.TryParse(cod_ot, cod_ot_numero) Then
                Exit Function
            End If
            lista_id_ot = fu.consulta_lista_string_campo_definido("SELECT d.id_ot FROM DodoM_ots as d WHERE d.f_eliminar IS NULL 
AND id_asunto =" & _asunto & " AND cod_ot = " & cod_ot & ";", "id_ot")
        End If
        Dim str_lista_ots As String = ""
        For Each id As String In lista_id_ot
            Dim id_ot_numero As Long
            ' One id that is not numeric aborts the whole selection, so no partial list reaches
            ' the IN clause.
            If Not Long.TryParse(id, id_ot_numero) Then
                Exit Function
            End If
            ' Each id is prepended, so the list ends up reversed with a trailing comma. For ids
            ' "7" then "9", the loop gives "7," and then "9,7,".
            str_lista_ots = id_ot_numero.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & str_lista_ots
        Next
        ' Trimming the last character turns "9,7," into "9,7" for the IN clause.
        str_lista_ots = str_lista_ots.Substring(0, str_lista_ots.Length - 1)

        'Consultamos el datatable que vamos a introducir en el gb control_economico
        Dim dt As New DataTable
        ' GROUP BY o.id_ot keeps one row per order even when the tnp or carga joins match several
        ' rows. This query also returns contrato_certificacion.
        dt = fu.Consulta_datatable("SELECT o.id_ot, o.cod_ot, o.ot_tnp, o.indice, t.numero_tnp, e.cod_ot_tnp_t_estado, c.descripcion, c.tag, 
s.supervisor, s.cod_supervisor, c.id_tipo_not, n.tipo_not, rc.tipo_subwin as subwin, c.contrato_certificacion
FROM DodoM_ots as o
LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=o.id_ot and c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor
LEFT JOIN gstpr_prod_tipo_not as n on n.id_tipo_not=c.id_tipo_not
LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL
LEFT JOIN DodoM_ots_tnps_tipos_estados as e on e.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado
LEFT JOIN DodoM_norravex_carga as rc on rc.id_ot=o.id_ot
WHERE o.f_eliminar IS NULL AND o.id_ot IN (" & str_lista_ots & ") GROUP BY o.id_ot")

        Dim lista_controleshash As New List(Of Hashtable)
        For Each fila In dt.Rows
            ' The keys mirror the selected column names, and the panel builder receives these
            ' Hashtables.
            Dim celda_hash As New Hashtable From
                    {
                        {"id_ot", fila("id_ot")},
                        {"cod_ot", fila("cod_ot")},
                        {"ot_tnp", fila("ot_tnp")},
                        {"indice", fila("indice")},
                        {"numero_tnp", fila("numero_tnp")},
                        {"cod_ot_tnp_t_estado", fila("cod_ot_tnp_t_estado")},
                        {"descripcion", fila("descripcion")},
                        {"tag", fila("tag")},
                        {"supervisor", fila("supervisor")},
                        {"cod_supervisor", fila("cod_supervisor")},
                        {"id_tipo_not", fila("id_tipo_not")},
                        {"tipo_not", fila("tipo_not")},
                        {"subwin", fila("subwin")},
                        {"contrato_certificacion", fila("contrato_certificacion")}
                    }
            lista_controleshash.Add(celda_hash)
        Next

        Dim gb_control_economico As New GroupBox

        gb_control_economico = rellenar_gb_control_economico(lista_controleshash)
        ' The panel always goes in cell (0,5), spanning 20 columns and 15 rows. This path first
        ' removes whatever is already there.
        If tlp_control_economico.GetControlFromPosition(0, 5) IsNot Nothing Then
            tlp_control_economico.Controls.Remove(tlp_control_economico.GetControlFromPosition(0, 5))
        End If
        ' The panel takes the same cell and the same 20x15 span in both paths, so either path
        ' replaces the panel left by the other.
        tlp_control_economico.Controls.Add(gb_control_economico, 0, 5)
        tlp_control_economico.SetColumnSpan(gb_control_economico, 20)
        tlp_control_economico.SetRowSpan(gb_control_economico, 15)

        Return True
    End Function

    ''' <summary>
    ''' This handler uses its sender as a Button. It shows every order still linked in the
    ''' production equipment table to the equipment named on that button.
    ''' </summary>
    Private Sub seleccionar_ot_equipos(sender As Object, e As EventArgs)
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consul As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_sender As New Button
        bt_sender = sender

        ' fu.id_dato derives the equipment id from the button text. If the result is not a Long,
        ' the handler does nothing and the current panel stays.
        Dim id_equipo As String = fu.id_dato(bt_sender.Text)
        Dim id_equipo_numero As Long
        If Not Long.TryParse(id_equipo, id_equipo_numero) Then
            Exit Sub
        End If

        Dim lista_id_ot As New List(Of String) From {}

        ' Only rows whose f_eliminar is NULL count, so orders unlinked from the equipment are left
        ' out.
        lista_id_ot = fu.consulta_lista_string_campo_definido("SELECT e.id_ot FROM DodoM_norravex_equipos_ots_produccion as e
WHERE e.f_eliminar IS NULL AND e.id_equipo = " & id_equipo_numero.ToString(System.Globalization.CultureInfo.InvariantCulture), "id_ot")

        Dim str_lista_ots As String = ""
        For Each id As String In lista_id_ot
            Dim id_ot_numero As Long
            If Not Long.TryParse(id, id_ot_numero) Then
                Exit Sub
            End If
            ' The same prepend-and-trim scheme as the single-order path is used here. Ids "3", "5"
            ' and "8" give "8,5,3".
            str_lista_ots = id_ot_numero.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & str_lista_ots
        Next
        ' An equipment with no linked orders leaves the panel as it was, rather than showing an
        ' empty one.
        If str_lista_ots.Length = 0 Then
            Exit Sub
        End If
        str_lista_ots = str_lista_ots.Substring(0, str_lista_ots.Length - 1)

        'Consultamos el datatable que vamos a introducir en el gb control_economico
        Dim dt As New DataTable
        ' Like the single-order query, this one groups by o.id_ot and filters deleted orders on o,
        ' but it has no contrato_certificacion column. An order with several tnp or carga rows
        ' gives one row here.
        dt = fu.Consulta_datatable("SELECT o.id_ot, o.cod_ot, o.ot_tnp, o.indice, t.numero_tnp, e.cod_ot_tnp_t_estado, c.descripcion, c.tag, 
s.supervisor, s.cod_supervisor, c.id_tipo_not, n.tipo_not, rc.tipo_subwin as subwin
FROM DodoM_ots as o
LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=o.id_ot and c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor
LEFT JOIN gstpr_prod_tipo_not as n on n.id_tipo_not=c.id_tipo_not
LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL
LEFT JOIN DodoM_ots_tnps_tipos_estados as e on e.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado
LEFT JOIN DodoM_norravex_carga as rc on rc.id_ot=o.id_ot
WHERE o.f_eliminar IS NULL AND o.id_ot IN (" & str_lista_ots & ") GROUP BY o.id_ot")

        ' These Hashtables carry no contrato_certificacion key, because this query does not select
        ' that column.
        Dim lista_controleshash As New List(Of Hashtable)
        For Each fila In dt.Rows
            Dim celda_hash As New Hashtable From
                    {
                        {"id_ot", fila("id_ot")},
                        {"cod_ot", fila("cod_ot")},
                        {"ot_tnp", fila("ot_tnp")},
                        {"indice", fila("indice")},
                        {"numero_tnp", fila("numero_tnp")},
                        {"cod_ot_tnp_t_estado", fila("cod_ot_tnp_t_estado")},
                        {"descripcion", fila("descripcion")},
                        {"tag", fila("tag")},
                        {"supervisor", fila("supervisor")},
                        {"cod_supervisor", fila("cod_supervisor")},
                        {"id_tipo_not", fila("id_tipo_not")},
                        {"tipo_not", fila("tipo_not")},
                        {"subwin", fila("subwin")}
                    }
            lista_controleshash.Add(celda_hash)
        Next

        Dim control_anterior As New Control
        If Not IsDBNull(tlp_control_economico.GetControlFromPosition(0, 5)) Then 'Eliminamos el control económico que hubiera, para poner el nuevo controle económico
            tlp_control_economico.Controls.Remove(tlp_control_economico.GetControlFromPosition(0, 5))
        End If
        ' The panel is built only after the previous control at (0,5) has been handled. It then
        ' gets the same position and span as the single-order path.
        Dim gb_control_economico As New GroupBox
        gb_control_economico = rellenar_gb_control_economico(lista_controleshash)
        tlp_control_economico.Controls.Add(gb_control_economico, 0, 5)
        tlp_control_economico.SetColumnSpan(gb_control_economico, 20)
        tlp_control_economico.SetRowSpan(gb_control_economico, 15)
    End Sub

#End Region
End Class
