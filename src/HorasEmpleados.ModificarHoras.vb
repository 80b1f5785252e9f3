' Part of a Windows Forms window that edits the hour lines of a work report (parte) and builds
' per-employee hour lines from the form's toggles. Each click handler collects the id_parte_datos
' of the rows selected in dgv_resumen. It pairs them with the changed fields and the
' e_crear/f_crear stamps and sends them through the Funciones update helpers keyed on
' id_parte_datos. It then reloads the grid with datos_parte_dgv, using the id_parte of the last
' selected row. Every method builds its own Funciones/Consultas from the shared _asunto, _auth_id
' and _id_cliente fields, and several read button Tag values as 0/1 switches.
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' There is no Handles clause, so this runs only if it is wired elsewhere, and sender must be a
    ''' ToolStripMenuItem. The item's Tag names the column that receives id_tipo_hora "1". Each
    ''' selected row gets its own update keyed by id_parte_datos.
    ''' </summary>
    Private Sub bt_añadir_horas_especiales_Click(sender As Object, e As EventArgs)
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim ts_b As New ToolStripMenuItem

        ts_b = sender

        Dim id_tipo_hora As String = "1"
        Dim id_parte_datos As String = ""
        Dim id_parte As String = ""

        If dgv_resumen.SelectedRows.Count > 0 Then
            For Each x In dgv_resumen.SelectedRows
                id_parte_datos = dgv_resumen.Rows(x.index).Cells("id_parte_datos").Value
                id_parte = dgv_resumen.Rows(x.index).Cells("id_parte").Value


                ' The table is rebuilt for each row so that it holds exactly one data row: the Tag
                ' column, the author and the current time.
                Dim dt_datos As New DataTable
                dt_datos.Columns.Add(ts_b.Tag)
                dt_datos.Columns.Add("e_crear")
                dt_datos.Columns.Add("f_crear")

                dt_datos.Rows.Add(id_tipo_hora, _auth_id, Now)

                fu.update_insert_select_tabla(dt_datos, "DodoM_partes_horas_datos", "id_parte_datos", id_parte_datos)
            Next

            ' Only the id_parte of the last row visited is used for the refresh, so this assumes
            ' all selected rows belong to one report.
            datos_parte_dgv(id_parte)

            MsgBox("Se han modificado los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If
    End Sub

    ''' <summary>
    ''' Returns up to two hashtables per employee from hbt_empleados_parte: a normal line (hr = n,
    ''' hcl = ncl) and an extra line (hr = e, hcl = ecl). Each carries the form's OT, subasunto,
    ''' client hour type, improductive code and toggle values. An employee for whom both pairs are
    ''' zero contributes nothing.
    ''' </summary>
    Function hbt_empleados_parte_horas_unico(id_parte As Integer) As List(Of Hashtable)
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim co As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim hbt_empleados_horas As New List(Of Hashtable)
        Dim hbt_importes_por_horas As New List(Of Hashtable)

        hbt_importes_por_horas = hbt_empleados_parte()

        Dim hbt_incidencia_temp As New Hashtable

        Dim th As Decimal
        Dim th_cl As Decimal

        ' Th and Th_cl are the totals that fu.tipo_hora splits into normal and extra portions for
        ' each employee.
        For Each x As DictionaryEntry In hbt_horas_guardar()
            If x.Key = "Th" Then
                th = CDec(x.Value)
            End If
            If x.Key = "Th_cl" Then
                th_cl = CDec(x.Value)
            End If
        Next

        Dim fecha As String = fu.Consulta_string("SELECT DATE_FORMAT(fecha,'%Y-%m-%d') as fecha FROM DodoM_partes_horas WHERE f_eliminar IS NULL AND id_parte = " & id_parte, "fecha")
        ' With vbMonday, Monday is 1, so 6 and 7 below are Saturday and Sunday.
        Dim dia_semana As Integer = Weekday(fecha, vbMonday)

        Dim n As Decimal = 0
        Dim e As Decimal = 0
        Dim ncl As Decimal = 0
        Dim ecl As Decimal = 0

        ' Each toggle button stores 0 or 1 in its Tag. The type choices below test only these two
        ' values, so any other Tag combination leaves incidencia_parte_tipo_hora at its previous
        ' value.
        Dim index_cliente As Integer = bt_cliente.Tag
        Dim index_impr As Integer = bt_impr.Tag
        Dim index_taller As Integer = bt_taller.Tag
        Dim index_admin As Integer = bt_administracion.Tag
        Dim index_noc As Integer = bt_nocturna.Tag
        Dim index_fest As Integer = bt_festiva.Tag
        Dim index_reten As Integer = bt_reten.Tag
        Dim index_plus As Integer = bt_plus.Tag

        Dim tipo_hora_cliente As Integer = cb_tipo_hora_cliente.SelectedValue
        Dim id_improductivo As Integer = -1

        Dim tb_temp As New TextBox

        ' If the group holds several TextBoxes, the last one wins. An empty text gives id_ot -1.
        For Each y In fu.ObtenerControles(Of TextBox)(gb_orden_trabajo)
            tb_temp = y
        Next


        Dim id_ot As Integer

        If tb_temp.Text = "" Then
            id_ot = -1
        Else
            id_ot = fu.id_dato(tb_temp.Text)
        End If

        Dim id_subasunto As Integer

        ' The first button whose Tag is 1 marks the chosen subasunto. If none is marked,
        ' id_subasunto stays 0.
        For Each x In fu.ObtenerControles(Of Button)(gb_subasuntos)
            Dim temp As New Button

            temp = x
            If temp.Tag = 1 Then
                id_subasunto = fu.id_dato(temp.Text)


                Exit For
            End If
        Next

        Dim bt_existe_incidencia_parte As Boolean

        bt_existe_incidencia_parte = existe_incidencia_parte()


        Dim index_hora As Integer

        Dim hbt_importes_hora As New Hashtable

        Dim incidencia_parte_tipo_hora As Integer

        ' n, e, ncl, ecl and incidencia_parte_tipo_hora are declared outside this loop. A key
        ' missing from tipo_hora's result therefore carries over the previous employee's value.
        For Each x In hbt_importes_por_horas
            Dim hbt_temp As New Hashtable
            Dim hbt_linea_extra As New Hashtable

            ' These have no initializer, so an employee hashtable without one of the keys inherits
            ' the value from the previous employee.
            Dim cod_empleado As Integer
            Dim grabar_cliente As String

            For Each y As DictionaryEntry In x
                If y.Key = "cod_empleado" Then
                    cod_empleado = y.Value
                End If

                If y.Key = "grabar_cliente" Then
                    grabar_cliente = y.Value
                End If
            Next

            Dim dt_temp As New DataTable

            ' Locals declared in a loop without an initializer keep their value between
            ' iterations. If this query returns no rows, hora_max, hr_n and hcl_n stay 0 for this
            ' employee. With several rows, the last row wins.
            dt_temp = fu.Consulta_datatable(co.datosyhoras_empleado(cod_empleado, fecha))
            ' The "= 0" initializers reset these for each employee before the rows are read.
            Dim hora_max As Decimal = 0
            Dim hr_n As Decimal = 0
            Dim hcl_n As Decimal = 0

            For Each z In dt_temp.Rows
                hora_max = z("hora_max")
                hr_n = z("hr_N")
                hcl_n = z("hcl_N")
            Next

            For Each z As DictionaryEntry In fu.tipo_hora(th, th_cl, hora_max, hr_n, hcl_n)
                If z.Key = "normal" Then
                    n = z.Value
                End If
                If z.Key = "extra" Then
                    e = z.Value
                End If
                If z.Key = "normal_cl" Then
                    ncl = z.Value
                End If
                If z.Key = "extra_cl" Then
                    ecl = z.Value
                End If
            Next

            ' On the first iteration this copies the combo value. If an existing report incidence
            ' then sets index_impr to 0, later employees keep that same id_improductivo, because
            ' it is never reset.
            If index_impr = 1 Then
                id_improductivo = cb_improductivos.SelectedValue
            End If

            ' Normal-hour type: neither toggle gives 1, night only gives 6, and festive (with or
            ' without night) gives 3. An existing report incidence overrides all of these with
            ' tipo_incidencia_parte().
            If n > 0 Or ncl > 0 Then
                If bt_existe_incidencia_parte Then
                    incidencia_parte_tipo_hora = tipo_incidencia_parte()
                    index_impr = 0
                Else
                    If index_noc = 0 And index_fest = 0 Then
                        incidencia_parte_tipo_hora = 1
                    ElseIf index_noc = 1 And index_fest = 0 Then
                        incidencia_parte_tipo_hora = 6
                    ElseIf index_noc = 0 And index_fest = 1 Then
                        incidencia_parte_tipo_hora = 3
                    ElseIf index_noc = 1 And index_fest = 1 Then
                        incidencia_parte_tipo_hora = 3
                    End If
                End If

                hbt_temp.Add("id_ot", id_ot)
                hbt_temp.Add("id_subasunto", id_subasunto)
                hbt_temp.Add("id_tipo_hora", incidencia_parte_tipo_hora)
                hbt_temp.Add("id_tipo_hora_cliente", tipo_hora_cliente)
                hbt_temp.Add("id_cod_improductivo", id_improductivo)

                hbt_temp.Add("hr", Decimal.Parse(n))
                hbt_temp.Add("hcl", Decimal.Parse(ncl))

                hbt_temp.Add("taller", index_taller)
                hbt_temp.Add("administracion", index_admin)
                hbt_temp.Add("nocturna", index_noc)
                hbt_temp.Add("festiva", index_fest)
                hbt_temp.Add("plus", index_plus)

                hbt_temp.Add("cod_empleado", cod_empleado)
                hbt_temp.Add("grabar_cliente", grabar_cliente)

                hbt_empleados_horas.Add(hbt_temp)

            End If

            ' Extra-hour type: neither toggle gives 2 on weekdays and 3 on weekends; night only
            ' gives 5 on weekdays and 3 on weekends; festive always gives 3. For example, a
            ' Saturday report with no toggles set produces type 3 for the extra line and type 1
            ' for the normal line.
            If e > 0 Or ecl > 0 Then
                If bt_existe_incidencia_parte Then
                    incidencia_parte_tipo_hora = tipo_incidencia_parte()
                    index_impr = 0
                Else

                    If index_noc = 0 And index_fest = 0 Then
                        If dia_semana = 6 Or dia_semana = 7 Then
                            incidencia_parte_tipo_hora = 3
                        Else
                            incidencia_parte_tipo_hora = 2
                        End If
                    ElseIf index_noc = 1 And index_fest = 0 Then
                        If dia_semana = 6 Or dia_semana = 7 Then
                            incidencia_parte_tipo_hora = 3
                        Else
                            incidencia_parte_tipo_hora = 5
                        End If
                    ElseIf index_noc = 0 And index_fest = 1 Then
                        incidencia_parte_tipo_hora = 3
                    ElseIf index_noc = 1 And index_fest = 1 Then
                        incidencia_parte_tipo_hora = 3
                    End If

                End If

                hbt_linea_extra.Add("id_ot", id_ot)
                hbt_linea_extra.Add("id_subasunto", id_subasunto)
                hbt_linea_extra.Add("id_tipo_hora", incidencia_parte_tipo_hora)
                hbt_linea_extra.Add("id_tipo_hora_cliente", tipo_hora_cliente)
                hbt_linea_extra.Add("id_cod_improductivo", id_improductivo)

                hbt_linea_extra.Add("hr", Decimal.Parse(e))
                hbt_linea_extra.Add("hcl", Decimal.Parse(ecl))

                hbt_linea_extra.Add("taller", index_taller)
                hbt_linea_extra.Add("administracion", index_admin)
                hbt_linea_extra.Add("nocturna", index_noc)
                hbt_linea_extra.Add("festiva", index_fest)
                hbt_linea_extra.Add("plus", index_plus)

                hbt_linea_extra.Add("cod_empleado", cod_empleado)
                hbt_linea_extra.Add("grabar_cliente", grabar_cliente)

                hbt_empleados_horas.Add(hbt_linea_extra)

            End If

        Next

        Return hbt_empleados_horas

    End Function

#Region "Modificar"

    ''' <summary>
    ''' Rewrites the report header from hbt_parte_nuevo() and saves it against the id_parte parsed
    ''' from the last TextBox in gb_parte_trabajo. If that group holds no TextBox, id_parte stays
    ''' Nothing when it is passed to the update.
    ''' </summary>
    Private Sub bt_cambiar_fecha_parte_Click(sender As Object, e As EventArgs) Handles bt_cambiar_fecha_parte.Click
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim hbt_temp As New Hashtable
        hbt_temp = hbt_parte_nuevo()

        Dim id_parte As String


        Dim tb_temp As New TextBox
        For Each f In fu.ObtenerControles(Of TextBox)(gb_parte_trabajo)
            tb_temp = f
            id_parte = fu.id_dato(tb_temp.Text)
        Next

        Dim dt_temp As New DataTable
        ' The field list is fetched from recuperar_campos_de_tabla and then filled from the
        ' hashtable by casar_tabla_hashtable before saving.
        dt_temp = fu.recuperar_campos_de_tabla(3)
        dt_temp = fu.casar_tabla_hashtable(dt_temp, hbt_temp)

        id_parte = fu.update_insert_select_tabla(dt_temp, "DodoM_partes_horas", "id_parte", id_parte)

        MsgBox("Se ha modificado el parte indicado")

    End Sub

    Private Sub bt_modificar_tipo_hora_Click(sender As Object, e As EventArgs) Handles bt_modificar_tipo_hora.Click
        MsgBox("Esta acción no está disponible")
    End Sub

    ''' <summary>
    ''' Writes the same two spinner values into every selected row, with nud_n going to hr and nud_e
    ''' going to hcl, as one batch keyed by id_parte_datos.
    ''' </summary>
    Private Sub bt_modificar_horas_Click(sender As Object, e As EventArgs) Handles bt_modificar_horas.Click
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim normales As Decimal = nud_n.Value
        Dim extras As Decimal = nud_e.Value
        Dim textbox_temp As New TextBox

        Dim id_parte_datos_list As New List(Of String)

        Dim id_parte As String = ""

        ' With no selection the list stays empty, so the Count check below shows the "nothing
        ' selected" message instead of calling the update.
        If dgv_resumen.SelectedRows.Count > 0 Then
            For Each x In dgv_resumen.SelectedRows

                id_parte_datos_list.Add(dgv_resumen.Rows(x.index).Cells("id_parte_datos").Value)
                id_parte = dgv_resumen.Rows(x.index).Cells("id_parte").Value

            Next
        End If

        Dim list_temp As New List(Of Hashtable)

        For Each x In id_parte_datos_list
            Dim hbt_temp As New Hashtable

            hbt_temp.Add("id_parte_datos", x)
            hbt_temp.Add("hr", normales)
            hbt_temp.Add("hcl", extras)

            hbt_temp.Add("e_crear", _auth_id)
            hbt_temp.Add("f_crear", Now)

            list_temp.Add(hbt_temp)
        Next

        If list_temp.Count <> 0 Then

            fu.update_insert_select_multiple_tabla(list_temp, "DodoM_partes_horas_datos", "id_parte_datos")
            datos_parte_dgv(id_parte)
            MsgBox("Se ha modificado la horas en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If

    End Sub

    Private Sub bt_modificar_ot_Click(sender As Object, e As EventArgs) Handles bt_modificar_ot.Click
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim ot As String = Nothing

        Dim tb_temp As New TextBox
        ' Only the TextBox named tb_orden_trabajo is read. If it is absent, ot stays Nothing.
        For Each x In fu.ObtenerControles(Of TextBox)(tlp_orden_trabajo)
            If x.Name = "tb_orden_trabajo" Then
                tb_temp = x
                ot = fu.id_dato(tb_temp.Text)
                Exit For
            End If
        Next

        ' In VB a Nothing string compares equal to "", so the first test already covers both
        ' cases. Returning here stops any row from being touched.
        If ot = "" Or IsNothing(ot) Then
            MsgBox("La ot no es valida, Proceso cancelado")
            Exit Sub
        End If

        Dim id_parte_datos_list As New List(Of String)

        Dim id_parte As String = ""

        If dgv_resumen.SelectedRows.Count > 0 Then
            For Each x In dgv_resumen.SelectedRows

                id_parte_datos_list.Add(dgv_resumen.Rows(x.index).Cells("id_parte_datos").Value)
                id_parte = dgv_resumen.Rows(x.index).Cells("id_parte").Value

            Next
        End If

        Dim list_temp As New List(Of Hashtable)

        For Each x In id_parte_datos_list
            Dim hbt_temp As New Hashtable

            hbt_temp.Add("id_parte_datos", x)
            hbt_temp.Add("id_ot", ot)

            hbt_temp.Add("e_crear", _auth_id)
            hbt_temp.Add("f_crear", Now)

            list_temp.Add(hbt_temp)
        Next

        If list_temp.Count <> 0 Then

            fu.update_insert_select_multiple_tabla(list_temp, "DodoM_partes_horas_datos", "id_parte_datos")
            datos_parte_dgv(id_parte)
            MsgBox("Se ha modificado la ot en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If

    End Sub

    ''' <summary>
    ''' Uses the same rule for picking the subasunto as hbt_empleados_parte_horas_unico, the first
    ''' button with Tag 1, and then batches it onto every selected row.
    ''' </summary>
    Private Sub bt_modificar_subasunto_Click(sender As Object, e As EventArgs) Handles bt_modificar_subasunto.Click
        Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)

        ' If no button is marked, the empty string is still written to each selected row.
        Dim id_subasunto As String = ""

        For Each x In fu.ObtenerControles(Of Button)(gb_subasuntos)
            Dim temp As New Button

            temp = x
            If temp.Tag = 1 Then
                id_subasunto = fu.id_dato(temp.Text)
                Exit For
            End If
        Next

        Dim id_parte_datos_list As New List(Of String)

        Dim id_parte As String = ""

        If dgv_resumen.SelectedRows.Count > 0 Then
            For Each x In dgv_resumen.SelectedRows

                id_parte_datos_list.Add(dgv_resumen.Rows(x.index).Cells("id_parte_datos").Value)
                id_parte = dgv_resumen.Rows(x.index).Cells("id_parte").Value

            Next
        End If

        Dim list_temp As New List(Of Hashtable)

        For Each x In id_parte_datos_list
            Dim hbt_temp As New Hashtable

            hbt_temp.Add("id_parte_datos", x)
            hbt_temp.Add("id_subasunto", id_subasunto)

            hbt_temp.Add("e_crear", _auth_id)
            hbt_temp.Add("f_crear", Now)

            list_temp.Add(hbt_temp)
        Next

        If list_temp.Count <> 0 Then

            fu.update_insert_select_multiple_tabla(list_temp, "DodoM_partes_horas_datos", "id_parte_datos")
            datos_parte_dgv(id_parte)
            MsgBox("Se ha modificado el subasunto en los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If
    End Sub

#End Region


End Class
