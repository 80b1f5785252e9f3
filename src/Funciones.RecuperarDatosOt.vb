' Reads and writes work-order data in the DodoM_ots tables and mirrors it into the open form named
' Configurar_ot. The insertar_ functions build a one-row DataTable stamped with _auth_id and the
' current time. They then look up the order's live row (f_eliminar IS NULL) and call insert_tabla
' when none is found, or update_insert_select_tabla with the found id otherwise. The recuperar_
' functions query by id_ot and gather column values into strings. They then find Configurar_ot
' among Application.OpenForms and write those strings into controls that ObtenerControles returns,
' matched by Name, Text or Tag. Each recuperar_ function returns True on every path it completes.
Partial Public Class Funciones

    ''' <summary>
    ''' Stores one date for an order under the column named by campo. It then derives a state number
    ''' from campo and writes it both to DodoM_ots_estados and to DodoM_ots.id_ot_t_estado. The
    ''' value returned is the id string from the date-table helper, not from the state-table one.
    ''' </summary>
    Public Function insertar_fecha_ot(campo As String, fecha As String, id_ot As Integer) As String
        Dim f_inicio As Boolean
        Dim t_estado As Integer
        ' The date goes into the column named campo, so one table shape serves f_inicio, f_fin or
        ' f_certificacion alike.
        Dim t_fecha As New DataTable
        t_fecha.Columns.Add(campo)
        t_fecha.Columns.Add("id_ot")
        t_fecha.Columns.Add("e_crear")
        t_fecha.Columns.Add("f_crear")
        t_fecha.Rows.Add(fecha, id_ot, _auth_id, Now)
        Dim id_ot_fecha As String = ""
        ' An empty string back means the order has no live date row yet; the If below uses that to
        ' choose insert over update.
        id_ot_fecha = Consulta_string("SELECT id_ot_fecha FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot = " & id_ot & ";", "id_ot_fecha")

        If id_ot_fecha = "" Then
            id_ot_fecha = insert_tabla(t_fecha, "DodoM_ots_fechas")
        Else
            id_ot_fecha = update_insert_select_tabla(t_fecha, "DodoM_ots_fechas", "id_ot_fecha", id_ot_fecha)
        End If


        ' f_fin maps to state 3 and f_certificacion to state 4. A campo outside the listed cases
        ' leaves t_estado at its default 0, and that 0 is still saved below.
        Select Case campo
            Case "f_inicio"
                If f_inicio Then
                    t_estado = 3
                Else
                    t_estado = 2
                End If
            Case "f_fin"
                t_estado = 3
            Case "f_certificacion"
                t_estado = 4
        End Select
        Dim t_estados As New DataTable
        t_estados.Columns.Add("id_ot")
        t_estados.Columns.Add("id_ot_t_estado")
        t_estados.Columns.Add("e_crear")
        t_estados.Columns.Add("f_crear")
        ' id_ot_t_estado carries the numeric state, for example 4 right after a certification date
        ' is stored.
        t_estados.Rows.Add(id_ot, t_estado, _auth_id, Now)
        ' Same lookup-then-insert-or-update pattern as the date row, here keyed on id_ot_estado.
        Dim id_ot_t_estado As String = Consulta_string("SELECT id_ot_estado FROM DodoM_ots_estados WHERE f_eliminar IS NULL AND id_ot = " & id_ot & ";", "id_ot_estado")
        If id_ot_t_estado = "" Then
            id_ot_t_estado = insert_tabla(t_estados, "DodoM_ots_estados")
        Else
            id_ot_t_estado = update_insert_select_tabla(t_estados, "DodoM_ots_estados", "id_ot_estado", id_ot_t_estado)
        End If
        ' The state is copied onto the order row itself as well, so DodoM_ots and
        ' DodoM_ots_estados carry the same number.
        id_ot = ejecutar_update("UPDATE DodoM_ots SET id_ot_t_estado= " & t_estado & " WHERE id_ot = " & id_ot)

        Return id_ot_fecha
    End Function

    ''' <summary>
    ''' Passing "#" for an argument leaves that field out entirely: its column is neither added nor
    ''' filled, so an update writes only the fields actually supplied. Returns the id string from
    ''' whichever helper runs.
    ''' </summary>
    Public Function insertar_datos_cliente_requeridos(descripcion As String, tag As String, supervisor As String, certificacion As String, acta As String, imputacion As String, autorizacion As String, contrato_certificacion As String, id_tipo_not As String, id_ot As String) As String
        Dim lista_valores As New List(Of String)
        Dim t_d_c_requeridos As New DataTable
        ' Each block appends its column and its value together, which keeps column i paired with
        ' lista_valores(i) for the copy loop below.
        If descripcion <> "#" Then
            t_d_c_requeridos.Columns.Add("descripcion")
            lista_valores.Add(descripcion)
        End If
        If tag <> "#" Then
            t_d_c_requeridos.Columns.Add("tag")
            lista_valores.Add(tag)
        End If
        If supervisor <> "#" Then
            t_d_c_requeridos.Columns.Add("id_supervisor")
            lista_valores.Add(supervisor)
        End If
        If certificacion <> "#" Then
            t_d_c_requeridos.Columns.Add("certificacion")
            lista_valores.Add(certificacion)
        End If
        If acta <> "#" Then
            t_d_c_requeridos.Columns.Add("acta")
            lista_valores.Add(acta)
        End If
        If imputacion <> "#" Then
            t_d_c_requeridos.Columns.Add("imputacion")
            lista_valores.Add(imputacion)
        End If
        If autorizacion <> "#" Then
            t_d_c_requeridos.Columns.Add("autorizacion")
            lista_valores.Add(autorizacion)
        End If
        If contrato_certificacion <> "#" Then
            t_d_c_requeridos.Columns.Add("contrato_certificacion")
            lista_valores.Add(contrato_certificacion)
        End If
        If id_tipo_not <> "#" Then
            t_d_c_requeridos.Columns.Add("id_tipo_not")
            lista_valores.Add(id_tipo_not)
        End If
        If id_ot <> "#" Then
            t_d_c_requeridos.Columns.Add("id_ot")
            lista_valores.Add(id_ot)
        End If
        ' The audit columns always come last. For example, with only tag and id_ot supplied, the
        ' columns are tag, id_ot, e_crear, f_crear and lista_valores holds four matching entries.
        t_d_c_requeridos.Columns.Add("e_crear")
        t_d_c_requeridos.Columns.Add("f_crear")
        lista_valores.Add(_auth_id)
        lista_valores.Add(Now)
        ' Values are placed by position, not by name, so any edit to the blocks above must keep
        ' each Columns.Add beside its lista_valores.Add.
        Dim fila = t_d_c_requeridos.NewRow()
        For i As Integer = 0 To lista_valores.Count - 1
            fila(i) = lista_valores(i)
        Next
        t_d_c_requeridos.Rows.Add(fila)
        Dim id_ot_dato_cliente As String = ""
        ' id_ot arrives as a string, so backslashes and single quotes are doubled before it is
        ' placed inside the quoted SQL literal; a Nothing id_ot becomes the empty string.
        Dim id_ot_sql As String = If(id_ot, "").Replace("\", "\\").Replace("'", "''")
        id_ot_dato_cliente = Consulta_string("SELECT id_ot_datos_cliente FROM DodoM_ots_datos_cliente WHERE f_eliminar IS NULL AND id_ot = '" & id_ot_sql & "';", "id_ot_datos_cliente")

        ' No live client-data row means insert; otherwise the found id_ot_datos_cliente is handed
        ' to the update helper.
        If id_ot_dato_cliente = "" Then
            id_ot_dato_cliente = insert_tabla(t_d_c_requeridos, "DodoM_ots_datos_cliente")
        Else
            id_ot_dato_cliente = update_insert_select_tabla(t_d_c_requeridos, "DodoM_ots_datos_cliente", "id_ot_datos_cliente", id_ot_dato_cliente)
        End If
        Return id_ot_dato_cliente
    End Function


    ''' <summary>
    ''' Checks the radio button on Configurar_ot whose Text equals the order's stored ot_tnp value.
    ''' </summary>
    Public Function recuperar_datos_ot(id_ot As Integer) As Boolean
        Dim resultado As Boolean = True
        Dim t_datos As New DataTable
        ' obtenermos los datos de la ot
        t_datos = Consulta_datatable("SELECT " &
                                              "o.ot_tnp " &
                                              "FROM DodoM_ots as o WHERE o.f_eliminar IS NULL AND o.id_ot = " & id_ot & ";")
        Dim ot_tnp As String = ""

        Dim rb_seleccionado As New RadioButton
        ' If several rows come back, the last non-null ot_tnp wins. With no rows or a null value,
        ' ot_tnp stays "", so only a button with empty Text could match.
        For Each row In t_datos.Rows
            If Not IsDBNull(row("ot_tnp")) Then
                ot_tnp = row("ot_tnp")
            End If
        Next
        ' When no open form is named Configurar_ot, f remains a freshly created Form with no
        ' controls of its own.
        Dim f As New Form
        For Each f_aux As Form In Application.OpenForms()
            If f_aux.Name = "Configurar_ot" Then
                f = f_aux
                Exit For
            End If
        Next
        Dim radiobuttons As New RadioButton
        For Each c As Control In Me.ObtenerControles(Of RadioButton)(f)
            ' Every radio button whose Text matches is checked, not only the first one found.
            If c.Text = ot_tnp Then
                rb_seleccionado = c
                rb_seleccionado.Checked = True
            End If
        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Fills the start, end, certification and planned-end date boxes on Configurar_ot from the
    ''' order's live row in DodoM_ots_fechas.
    ''' </summary>
    Public Function recuperar_fechas_ot(id_ot As Integer) As Boolean
        Dim resultado As Boolean = True
        Dim t_datos As New DataTable
        ' obtenermos los datos de la ot
        t_datos = Consulta_datatable("SELECT " &
                                              "f.f_inicio, f.f_fin, f.f_certificacion, f.f_prevista_fin " &
                                              "FROM DodoM_ots_fechas as f  
WHERE f.f_eliminar IS NULL AND f.id_ot = " & id_ot & ";")
        Dim inicio As String = ""
        Dim fin As String = ""
        Dim certificacion As String = ""
        Dim f_prevista_fin As String = ""
        ' A null column keeps its "" default, so its box is emptied rather than left showing
        ' earlier text. With several rows, the last non-null value per column is kept.
        For Each row In t_datos.Rows
            If Not IsDBNull(row("f_inicio")) Then
                inicio = row("f_inicio")
            End If
            If Not IsDBNull(row("f_fin")) Then
                fin = row("f_fin")
            End If
            If Not IsDBNull(row("f_certificacion")) Then
                certificacion = row("f_certificacion")
            End If
            If Not IsDBNull(row("f_prevista_fin")) Then
                f_prevista_fin = row("f_prevista_fin")
            End If

        Next
        Dim f As New Form
        For Each f_aux As Form In Application.OpenForms()
            If f_aux.Name = "Configurar_ot" Then
                f = f_aux
                Exit For
            End If
        Next
        Dim txt_fecha As New TextBox
        ' Each box is located by its own full scan of the form's text boxes, matched on Name.
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_inicio" Then
                txt_fecha = c
                txt_fecha.ResetText()
                txt_fecha.Text = inicio
            End If
        Next
        txt_fecha = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_fin" Then
                txt_fecha = c
                txt_fecha.ResetText()
                txt_fecha.Text = fin
            End If
        Next
        txt_fecha = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            ' tb_certificacion is also written by recuperar_datos_cliente_requeridos, so whichever
            ' of the two runs last decides what this box shows.
            If c.Name = "tb_certificacion" Then
                txt_fecha = c
                txt_fecha.ResetText()
                txt_fecha.Text = certificacion
            End If
        Next
        txt_fecha = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_f_prevista_fin" Then
                txt_fecha = c
                txt_fecha.ResetText()
                txt_fecha.Text = f_prevista_fin
            End If
        Next


        Return resultado
    End Function

    ''' <summary>
    ''' Fills the client-data boxes on Configurar_ot and checks the notification-type radio button
    ''' for the order.
    ''' </summary>
    Public Function recuperar_datos_cliente_requeridos(id_ot As Integer) As Boolean
        Dim resultado As Boolean = True
        ' The query joins the supervisor table with a LEFT JOIN, so an order without a matching
        ' supervisor still returns its client row. It also builds a display string of supervisor
        ' code and name separated by a comma and space.
        Dim t_datos As New DataTable
        ' obtenermos los datos de la ot
        t_datos = Consulta_datatable("SELECT c.*, concat_WS(', ', s.cod_supervisor, s.supervisor) as supervisor, c.id_tipo_not, c.imputacion, c.autorizacion FROM DodoM_ots_datos_cliente as c 
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor WHERE c.f_eliminar IS NULL AND c.id_ot = " & id_ot & ";")
        Dim descripcion As String = ""
        Dim tag As String = ""
        Dim supervisor As String = ""
        Dim certificacion As String = ""
        Dim acta As String = ""
        Dim id_tipo_not As String = ""
        Dim imputacion As String = ""
        Dim autorizacion As String = ""
        Dim contrato_certificacion As String = ""

        For Each row In t_datos.Rows
            If Not IsDBNull(row("descripcion")) Then
                descripcion = row("descripcion")
            End If
            If Not IsDBNull(row("tag")) Then
                tag = row("tag")
            End If
            ' The null test is on id_supervisor, but the text kept is the joined display string,
            ' so the box shows code and name rather than the raw id.
            If Not IsDBNull(row("id_supervisor")) Then
                supervisor = row("supervisor")
            End If
            If Not IsDBNull(row("certificacion")) Then
                certificacion = row("certificacion")
            End If
            If Not IsDBNull(row("acta")) Then
                acta = row("acta")
            End If
            If Not IsDBNull(row("id_tipo_not")) Then
                id_tipo_not = row("id_tipo_not")
            End If
            If Not IsDBNull(row("imputacion")) Then
                imputacion = row("imputacion")
            End If
            If Not IsDBNull(row("autorizacion")) Then
                autorizacion = row("autorizacion")
            End If
            If Not IsDBNull(row("contrato_certificacion")) Then
                contrato_certificacion = row("contrato_certificacion")
            End If
        Next
        Dim f As New Form
        For Each f_aux As Form In Application.OpenForms()
            If f_aux.Name = "Configurar_ot" Then
                f = f_aux
                Exit For
            End If
        Next
        Dim txt_datos_cliente As New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_descripcion" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = descripcion
            End If
        Next
        ' tb_tag and the following boxes follow the same pattern: a full scan, then a match on
        ' Name, then a reset and the stored text, or "" when the column was null.
        Dim rb_tipo_not As New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_tag" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = tag
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_supervisor" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = supervisor
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_certificacion" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = certificacion
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_acta" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = acta
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_imputacion" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = imputacion
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_autorizacion" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = autorizacion
            End If
        Next
        txt_datos_cliente = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_contrato_certificacion" Then
                txt_datos_cliente = c
                txt_datos_cliente.ResetText()
                txt_datos_cliente.Text = contrato_certificacion
            End If
        Next
        Dim radiobuttons As New RadioButton
        For Each c As Control In Me.ObtenerControles(Of RadioButton)(f)

            ' This match uses the control's Tag, not its Text: the button whose Tag equals the
            ' stored id_tipo_not is checked. Every button that matches is checked.
            If c.Tag = id_tipo_not Then
                radiobuttons = c
                radiobuttons.Checked = True
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Shows the order's TNP number and TNP state code in two text boxes on Configurar_ot.
    ''' </summary>
    Public Function recuperar_datos_tnp(id_ot As Integer) As Boolean
        Dim resultado As Boolean = True
        ' The LEFT JOIN keeps the TNP number even when no state row matches; in that case
        ' cod_ot_tnp_t_estado is null and estado_tnp stays "".
        Dim t_datos As New DataTable
        ' obtenermos los datos de la ot
        t_datos = Consulta_datatable("SELECT t.numero_tnp, e.cod_ot_tnp_t_estado FROM DodoM_ots_tnps as t 
        LEFT JOIN DodoM_ots_tnps_tipos_estados as e on e.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado WHERE t.f_eliminar IS NULL AND t.id_ot = " & id_ot & ";")
        Dim numero_tnp As String = ""
        Dim estado_tnp As String = ""

        ' As in the other readers, the last non-null value across returned rows is the one
        ' displayed.
        For Each row In t_datos.Rows
            If Not IsDBNull(row("numero_tnp")) Then
                numero_tnp = row("numero_tnp")
            End If
            If Not IsDBNull(row("cod_ot_tnp_t_estado")) Then
                estado_tnp = row("cod_ot_tnp_t_estado")
            End If
        Next
        Dim f As New Form
        For Each f_aux As Form In Application.OpenForms()
            If f_aux.Name = "Configurar_ot" Then
                f = f_aux
                Exit For
            End If
        Next
        Dim txt_datos_tnp As New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            If c.Name = "tb_num_tnp" Then
                txt_datos_tnp = c
                txt_datos_tnp.ResetText()
                txt_datos_tnp.Text = numero_tnp
            End If
        Next
        txt_datos_tnp = New TextBox
        For Each c As Control In Me.ObtenerControles(Of TextBox)(f)

            ' tb_estado_tnp shows the state code from the joined table, not the numeric
            ' id_ot_tnp_t_estado.
            If c.Name = "tb_estado_tnp" Then
                txt_datos_tnp = c
                txt_datos_tnp.ResetText()
                txt_datos_tnp.Text = estado_tnp
            End If
        Next

        ' True is returned whether or not the form or any matching control was found.
        Return resultado
    End Function

End Class
