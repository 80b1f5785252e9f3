' Handlers on the tests form that carry the selected union/test pairs through their life cycle:
' marking or unmarking a required test, adding marked tests to a batch, recording a report result
' per sector, and painting union buttons by test type. Each handler builds its own Funciones
' helper from the form's asunto_, _auth_id and id_cliente_, reads the pairs from
' ensayos_uniones(), and ends by moving the affected unions to a new state in
' gstpr_wm_estados_ensayos through desbloqueo_estado and añadir_estado_uniones. Marking gives
' state 2 and unmarking state 1. Batching gives state 3, and a report gives state 5 or 6. The
' batch and report handlers take their target id from the last TextBox in gb_remesas or
' gb_informes and cancel when it yields an empty id.
Imports System.ComponentModel
Imports Extensions

Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Marks or unmarks the required test of every listed pair, chosen by the sender's Name:
    ''' "bt_marcar" inserts and "bt_desmarcar" soft-deletes. Unions are then moved to state 2 or 1.
    ''' A button with any other name changes no rows and no states but still shows the final
    ''' message.
    ''' </summary>
    Public Sub marcar_end_inicial(sender As Button, e As EventArgs)

        Dim FUNCION As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim bt As New Button

        bt = sender

        Dim existe As Boolean = False
        Dim existe_r_i As Boolean = False
        Dim res As Integer
        Dim id_union As Integer
        Dim id_end As Integer

        Dim uniones As New List(Of Hashtable)
        ' Each hashtable describes one pair, with the union id under key "union" and the test id
        ' under "end". An empty list skips everything, including the message.
        uniones = FUNCION.ensayos_uniones()
        ' Collects the unions whose state is changed after the loop. Integer ids go in as strings,
        ' which is why removal below converts with CStr to match.
        Dim id_unions_marcadas As New List(Of String)
        If uniones.Count > 0 Then
            For i As Integer = 0 To uniones.Count - 1
                Dim elementos As New Hashtable
                ' id_union and id_end are declared outside the loop, so an entry lacking one of
                ' the keys keeps the previous pair's value.
                For Each item As DictionaryEntry In uniones(i)
                    If item.Key = "union" Then
                        id_union = item.Value
                        id_unions_marcadas.Add(id_union)
                    ElseIf item.Key = "end" Then
                        id_end = item.Value
                    End If
                Next
                ' existe decides whether marking inserts. existe_r_i decides whether unmarking is
                ' allowed, because a required test already linked to a batch must stay.
                existe = FUNCION.existe_end_requerido(id_union, id_end)
                FUNCION.existe_diametro_union(id_union)
                Dim id_end_requerido As Integer = FUNCION.id_end_requerido(id_union, id_end)
                existe_r_i = FUNCION.existe_end_requerido_r_i(0, id_end_requerido)
                If bt.Name = "bt_desmarcar" Then
                    If existe_r_i = False Then
                        Dim consulta As String
                        ' Unmarking is a soft delete: the row stays, stamped with the deletion
                        ' time and the user.
                        consulta = "UPDATE gstpr_wm_end_requeridos SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_end_requerido = " & id_end_requerido
                        res = FUNCION.ejecutar_update(consulta)
                    Else
                        MsgBox("la union se encuentra dentro de una remesa, no se puede desmarcar, quítela primero de la remesa")
                        ' Dropping the union here keeps it out of the state reset to 1 below.
                        id_unions_marcadas.Remove(CStr(id_union))
                    End If
                ElseIf bt.Name = "bt_marcar" Then 'insert
                    ' An already marked pair skips the insert, yet its union is still listed and
                    ' moved to state 2.
                    If existe = False Then

                        Dim tabla As New DataTable
                        tabla.Columns.Add("id_union")
                        tabla.Columns.Add("id_end")
                        tabla.Columns.Add("liberado")
                        tabla.Columns.Add("e_crear")
                        tabla.Columns.Add("f_crear")
                        tabla.Rows.Add(id_union, id_end, "0", _auth_id, Now)

                        ' The value insert_tabla returns is used as the required-test key for the
                        ' sector rows that follow.
                        Dim result As Integer = FUNCION.insert_tabla(tabla, "gstpr_wm_end_requeridos")

                        'se calculan los sectores y se insertan
                        Dim lista_sectores As New List(Of Hashtable)
                        ' Each returned hashtable gives one sector under key "sector", and each
                        ' sector becomes one row through insert_sectores.
                        lista_sectores = FUNCION.calculo_sectores(id_union, id_end, -1)
                        For ii As Integer = 0 To lista_sectores.Count - 1
                            Dim sectores As New DataTable
                            Dim elementos_sector As New Hashtable
                            Dim sector As Integer
                            For Each item As DictionaryEntry In lista_sectores(ii)
                                If item.Key = "sector" Then
                                    sector = item.Value
                                End If
                            Next
                            FUNCION.insert_sectores(result, sector)
                        Next

                    End If
                End If
            Next
            ' States are applied once, for the whole list, after the per-pair work.
            If bt.Name = "bt_desmarcar" Then
                Dim id_estado As Integer = 1
                Dim estado_list As New List(Of String)
                estado_list = FUNCION.desbloqueo_estado("gstpr_wm_estados_ensayos", id_estado, id_unions_marcadas)
                FUNCION.añadir_estado_uniones("update", estado_list, id_estado, "id_estado_ensayo", Now)
            ElseIf bt.Name = "bt_marcar" Then
                Dim id_estado As Integer = 2
                Dim estado_list As New List(Of String)
                estado_list = FUNCION.desbloqueo_estado("gstpr_wm_estados_ensayos", id_estado, id_unions_marcadas)
                FUNCION.añadir_estado_uniones("update", estado_list, id_estado, "id_estado_ensayo", Now)
                ' The stored procedure runs only after marking, once the unions are already in
                ' state 2.
                FUNCION.ejecutar_insert("CALL asignar_etiquetas_batch();")
            End If
            MsgBox("Se han marcado los END seleccionados")
        End If
    End Sub
    ''' <summary>
    ''' Adds every marked test in the list to the batch chosen in gb_remesas, copies its sectors,
    ''' and moves the unions to state 3.
    ''' </summary>
    Public Sub remesa_end(sender As Button, e As MouseEventArgs)
        Dim FUNCION As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim txt As New TextBox
        ' The empty loop only leaves txt on the last TextBox found. With none, txt stays the new
        ' empty TextBox and the batch id comes out empty.
        For Each txt In FUNCION.ObtenerControles(Of TextBox)(gb_remesas)
        Next
        Dim id_dato As String
        id_dato = FUNCION.id_dato(txt.Text)

        ' Without a batch id nothing is written and no state changes.
        If id_dato = "" Then
            MsgBox("No ha seleccionado ningna remesa. Proceso cancelado")
            Exit Sub
        End If

        Dim existe_r_i As Boolean = False
        Dim id_union As Integer
        Dim id_end As Integer

        Dim uniones As New List(Of Hashtable)
        uniones = FUNCION.ensayos_uniones()
        Dim id_unions_marcadas As New List(Of String)
        If uniones.Count > 0 Then
            For i As Integer = 0 To uniones.Count - 1
                Dim elementos As New Hashtable
                For Each item As DictionaryEntry In uniones(i)
                    If item.Key = "union" Then
                        id_union = item.Value
                        id_unions_marcadas.Add(id_union)
                    ElseIf item.Key = "end" Then
                        id_end = item.Value
                    End If
                Next

                Dim id_end_requerido As Integer = FUNCION.id_end_requerido(id_union, id_end)
                ' -1 means the pair has no required test, so it is neither batched nor moved to
                ' state 3.
                If id_end_requerido <> -1 Then
                    existe_r_i = FUNCION.existe_end_requerido_r_i(0, id_end_requerido)

                    ' A required test already linked to a batch is not linked again, but its
                    ' sectors and state are still processed.
                    If existe_r_i = False Then
                        ' The union's current production record id is stored with the link. The
                        ' report handler can later soft-delete that record when a rejection needs
                        ' a repeat.
                        Dim repetir_produccion_union As Integer = FUNCION.existe_produccion_union(id_union)

                        'valor repetir produccion
                        Dim tabla As New DataTable
                        tabla.Columns.Add("id_end_requerido")
                        tabla.Columns.Add("id_end_remesa")
                        tabla.Columns.Add("id_datos_produccion_union")
                        tabla.Columns.Add("cerrado")
                        tabla.Columns.Add("e_crear")
                        tabla.Columns.Add("f_crear")
                        ' The link starts with cerrado "0" and points at the selected batch id.
                        tabla.Rows.Add(id_end_requerido, id_dato, repetir_produccion_union, "0", _auth_id, Now)

                        FUNCION.insert_tabla(tabla, "gstpr_wm_end_requeridos_r_i")

                    End If

                    Dim lista_sectores As New List(Of Hashtable)
                    lista_sectores = FUNCION.calculo_sectores(id_union, id_end, -1)
                    For ii As Integer = 0 To lista_sectores.Count - 1
                        Dim sectores As New DataTable
                        Dim elementos_sector As New Hashtable
                        Dim sector As Integer
                        For Each item As DictionaryEntry In lista_sectores(ii)
                            If item.Key = "sector" Then
                                sector = item.Value
                            End If
                        Next
                        ' A sector the required test already has, from marking or an earlier batch,
                        ' is not inserted again.
                        If FUNCION.Consulta_datatable_p("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND id_end_requerido = @id_end_requerido AND id_sector_rx = @id_sector_rx",
                            New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id_end_requerido", id_end_requerido), New MySqlConnector.MySqlParameter("@id_sector_rx", sector)}).Rows.Count = 0 Then
                            FUNCION.insert_sectores(id_end_requerido, sector)
                        End If
                    Next

                Else
                    id_unions_marcadas.Remove(CStr(id_union))
                End If

            Next

            ' Every union still in the list goes to state 3, including those whose link already
            ' existed.
            Dim id_estado As Integer = 3
            Dim estado_list As New List(Of String)
            estado_list = FUNCION.desbloqueo_estado("gstpr_wm_estados_ensayos", id_estado, id_unions_marcadas)
            FUNCION.añadir_estado_uniones("update", estado_list, id_estado, "id_estado_ensayo", Now)
            MsgBox("Se han guardado los END marcados en la remesa indicada")
        End If
    End Sub
    ''' <summary>
    ''' Records the report's result for the listed pairs: acceptance or a rejection reason, taken
    ''' from the clicked button. It then moves each union to state 6 when its required test is fully
    ''' released, or to state 5 otherwise.
    ''' </summary>
    Public Sub informe_end(sender As Button, e As EventArgs)
        Dim FUNCION As New Funciones(asunto_, _auth_id, id_cliente_)

        Dim bt As New Button
        bt = sender
        Dim id_union As Integer
        Dim id_end As Integer

        ' Only an explicit Yes continues; No and Cancel both abort.
        If MsgBox("¿Quiere marcar los ensayos indicados para las uniones marcadas como " & bt.Text & "?", vbYesNoCancel) <> vbYes Then
            Exit Sub
        End If

        ' The button's Tag carries the rejection value passed to update_sectores, overwritten with
        ' 1 when the text is "ACEPTADO".
        Dim rechazo As Integer = bt.Tag
        Dim id_motivo_rechazo As Integer = -1
        If bt.Text <> "ACEPTADO" Then
            ' The reason id is the part of the Name before the first underscore. For Name "4_rx"
            ' this gives 4, and a name without a numeric prefix fails the Integer conversion.
            id_motivo_rechazo = bt.Name.Split("_")(0)
        End If
        Dim txt As New TextBox
        ' As in remesa_end, the last TextBox in gb_informes supplies the report id.
        For Each txt In FUNCION.ObtenerControles(Of TextBox)(gb_informes)
        Next
        Dim id_dato As String
        id_dato = FUNCION.id_dato(txt.Text)

        If id_dato = "" Then
            MsgBox("No ha seleccionado ningún informe. Proceso cancelado")
            ' Without a report, any tlp_resultado_sectores panel inside gb_resultado is removed
            ' before cancelling.
            For Each tbl As TableLayoutPanel In FUNCION.ObtenerControles(Of TableLayoutPanel)(Me.gb_resultado)
                Dim tlp As New TableLayoutPanel
                tlp = tbl

                For Each control_ As Control In FUNCION.ObtenerControles(Of TableLayoutPanel)(tlp)
                    If control_.Name = "tlp_resultado_sectores" Then
                        tlp.Controls.Remove(control_)
                    End If
                Next control_
            Next
            Exit Sub
        End If

        Dim existe As Boolean = False
        Dim existe_r_i As Boolean = False

        Dim uniones As New List(Of Hashtable)
        uniones = FUNCION.ensayos_uniones()
        If uniones.Count > 0 Then
            For i As Integer = 0 To uniones.Count - 1
                Dim elementos As New Hashtable
                For Each item As DictionaryEntry In uniones(i)
                    If item.Key = "union" Then
                        id_union = item.Value
                    ElseIf item.Key = "end" Then
                        id_end = item.Value
                    End If
                Next
                Dim id_end_requerido As Integer = FUNCION.id_end_requerido(id_union, id_end)
                existe_r_i = FUNCION.existe_end_requerido_r_i(-1, id_end_requerido)


                ' Only pairs already linked to a batch can receive a report result.
                If existe_r_i = True Then
                    ' Writes the report id onto the batch link and returns that link's id, which
                    ' keys the sector check and the update.
                    Dim id_end_requerido_r_i As Integer = FUNCION.update_informe_requerido_r_i(id_end_requerido, id_dato)
                    'añadir al end_sectores
                    existe = FUNCION.existe_end_sectores(id_end_requerido_r_i, id_end_requerido, id_motivo_rechazo)
                    ' A result already stored for this link, test and reason is not written again,
                    ' and the state is not touched either.
                    If existe = False Then
                        'si se acepta, desbloqueamos el end. si no no
                        If bt.Text = "ACEPTADO" Then
                            rechazo = 1
                            FUNCION.update_sectores(id_end_requerido, id_end_requerido_r_i, rechazo, id_motivo_rechazo, 1)
                        Else
                            FUNCION.update_sectores(id_end_requerido, id_end_requerido_r_i, rechazo, id_motivo_rechazo, 0)
                            'repetir end
                            If rechazo <> 1 And repetir_produccion <> id_end_requerido Then
                                If MsgBox("Este rechazo, ¿supone volver a pasar por produccion la union rechazada?", vbYesNo) = vbYes Then
                                    'función de borrar una produccion union existente
                                    Dim resultado As Integer = FUNCION.existe_produccion_union(id_union)
                                    Dim tbl_datos As New DataTable
                                    tbl_datos.Columns.Add("e_eliminar")
                                    tbl_datos.Columns.Add("f_eliminar")
                                    tbl_datos.Rows.Add(_auth_id, Now)
                                    ' The current production record of the union is soft-deleted
                                    ' by stamping e_eliminar and f_eliminar on its id.
                                    resultado = FUNCION.update_tabla(tbl_datos, "gstpr_wm_datos_produccion_union", "id_datos_produccion_union", resultado)
                                    resultado = FUNCION.existe_produccion_union(id_union)
                                    repetir_produccion = id_end_requerido
                                End If
                            End If

                        End If
                        ' si todos los end liberados: final = true en end_requeridos
                        'si no final = false
                        Dim liberado As Integer = FUNCION.end_liberado(id_end_requerido)
                        Dim id_unions_marcadas As New List(Of String) From {id_union}
                        If liberado = 1 Then
                            id_end_requerido = FUNCION.update_requerido(id_end_requerido)
                            Dim id_estado As Integer = 6
                            Dim estado_list As New List(Of String)
                            estado_list = FUNCION.desbloqueo_estado("gstpr_wm_estados_ensayos", id_estado, id_unions_marcadas)
                            FUNCION.añadir_estado_uniones("update", estado_list, id_estado, "id_estado_ensayo", Now)
                            MsgBox("Se han guardado los resultados indicados y se ha liberado el ensayo completo")
                        Else
                            Dim id_estado As Integer = 5
                            Dim estado_list As New List(Of String)
                            estado_list = FUNCION.desbloqueo_estado("gstpr_wm_estados_ensayos", id_estado, id_unions_marcadas)
                            FUNCION.añadir_estado_uniones("update", estado_list, id_estado, "id_estado_ensayo", Now)
                            MsgBox("Se han guardado los resultados indicados pero quedan sectores del ensayo por liberar")
                        End If

                        ' After an acceptance the result panels are cleared and the loop continues
                        ' with the next pair.
                        If bt.Text = "ACEPTADO" Then
                            For Each tbl As TableLayoutPanel In FUNCION.ObtenerControles(Of TableLayoutPanel)(Me.gb_resultado)
                                Dim tlp As New TableLayoutPanel
                                tlp = tbl

                                For Each control_ As Control In FUNCION.ObtenerControles(Of TableLayoutPanel)(tlp)
                                    If control_.Name = "tlp_resultado_sectores" Then
                                        tlp.Controls.Remove(control_)
                                    End If
                                Next control_
                            Next
                        Else
                            ' After a rejection the loop stops, so later pairs in the list are
                            ' left for another click.
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Paints each union button whose id matches a test type with an image built from the union
    ''' code and the type's colour code. The selected isometric and the test type filter the query.
    ''' </summary>
    Private Sub BackgroundWorker_uniones_dowork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker_uniones.DoWork
        ' DoWork runs on a background thread, so the body is re-entered on the UI thread through
        ' Invoke before it touches any control.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub() BackgroundWorker_uniones_dowork(sender, e)))
            Exit Sub
        End If

        ' A non-numeric argument falls back to type 3.
        Dim tipo As Integer = IIf(Not IsNumeric(e.Argument), 3, e.Argument)
        Dim tlp_uniones As New TableLayoutPanel


        Dim FUNCION As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)

        ' If no panel is named tlp_uniones, the new empty panel stays and no button is painted.
        For Each ctrls As Control In FUNCION.ObtenerControles(Of TableLayoutPanel)(Me.gb_uniones)
            If ctrls.Name = "tlp_uniones" Then
                tlp_uniones = ctrls

            End If
        Next ctrls

        Dim id_isometrico As Integer = -1
        ' The selected isometric is the button in tlp_isometrico whose Tag equals 1. With none, -1
        ' goes to the query.
        For Each controles As Control In FUNCION.ObtenerControles(Of TableLayoutPanel)(Me.gb_isometricos)

            Dim tlp_isometricos As New TableLayoutPanel
            If controles.Name = "tlp_isometrico" Then
                tlp_isometricos = controles

                For Each control_ As Control In FUNCION.ObtenerControles(Of Button)(tlp_isometricos)
                    If control_.Tag = 1 Then
                        id_isometrico = FUNCION.id_dato(control_.Text)
                        Exit For
                    End If
                Next control_
            End If
        Next controles

        ' Each returned string carries an id read by id_dato and, as its second space-separated
        ' token, the integer colour code.
        Dim end_types As List(Of String) = FUNCION.consulta_lista_string(FUNCION.consulta_color_codigo_union_end(id_isometrico, tipo))


        For Each tipo_end In end_types

            Dim id_color As String = FUNCION.id_dato(tipo_end)
            ' The token after the first space is converted to Integer, so a string without a space
            ' or a number there fails.
            Dim codigo_color As Integer = tipo_end.Split(" ")(1)


            For Each btns As Button In FUNCION.ObtenerControles(Of Button)(tlp_uniones)

                Dim btn As New Button
                btn = btns

                Dim id_union_color As String = FUNCION.id_dato(btn.Name)
                ' The union code is likewise the token after the first space of the button's Name.
                Dim codigo_union As String = btn.Name.Split(" ")(1)

                If id_union_color = id_color Then

                    Dim Bandera_color As Bitmap = FUNCION.convertir_texto_imagen(codigo_union, codigo_color, 24)
                    btn.BackgroundImage = CType(Bandera_color, Image)
                    btn.BackgroundImageLayout = ImageLayout.Center
                    btn.TextImageRelation = TextImageRelation.ImageAboveText
                    ' Only the first button matching a type is painted, and then the next type is
                    ' taken.
                    Exit For
                End If
            Next btns


        Next

    End Sub

    ''' <summary>
    ''' Starts the painting worker with the id read from the clicked button's text as the test type.
    ''' </summary>
    Public Sub pintar_color_botones_uniones_desde_tipos_end(sender As Button, e As EventArgs)
        Dim bt As New Button
        bt = sender
        Dim FUNCION_COLORES As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim id_end As String = FUNCION_COLORES.id_dato(bt.Text)

        ' A click while the worker is still running is ignored rather than queued.
        If Me.BackgroundWorker_uniones.IsBusy Then Exit Sub
        Me.BackgroundWorker_uniones.RunWorkerAsync(id_end)

    End Sub

    ''' <summary>
    ''' Acutaliza los datos de una remesa al clickar uno de ellos
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub actualizar_datos_remesa(sender As TextBox, e As EventArgs)
        Dim FUNCION As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim txt As New TextBox
        txt = sender
        Dim id_dato As String = FUNCION.id_dato(txt.Text)

        ' Text that does not yield a numeric id leaves the remesa buttons unchanged.
        If Not IsNumeric(id_dato) Then Exit Sub

        Dim hashtable_datos_remesa As New Hashtable
        hashtable_datos_remesa = FUNCION.datos_end_remesa(id_dato)
        Dim fecha_remesa As String = ""
        ' Missing keys leave lab and vent at -1 and the date empty, so the lookups below run with
        ' -1 and the date button is cleared.
        Dim lab As Integer = -1
        Dim vent As Integer = -1
        For Each item As DictionaryEntry In hashtable_datos_remesa
            If item.Key = "Laboratorio" Then
                lab = item.Value
            ElseIf item.Key = "Fecha_end" Then
                ' For example, a stored date of 5 March 2024 is shown as "05-03-2024".
                fecha_remesa = Format(CDate(item.Value), "dd-MM-yyyy")
            ElseIf item.Key = "Ventana" Then
                vent = item.Value
            End If
        Next

        ' The three targets are Buttons despite their dtp_ and cb_ names. Each gets its text set
        ' independently, found by Name.
        For Each btn As Button In FUNCION.ObtenerControles(Of Button)(Me.gb_remesas)
            Dim bt_ As New Button
            If btn.Name = "dtp_remesa" Then
                btn.Text = fecha_remesa
            End If
            If btn.Name = "cb_laboratorio" Then
                Dim cb As Button = btn
                Dim lab_str As String = FUNCION.Consulta_string("SELECT laboratorio FROM gstpr_calidad_laboratorios WHERE id_laboratorio = " & lab, "laboratorio")
                cb.Text = lab_str
            End If
            If btn.Name = "cb_ventana" Then
                Dim cb As Button = btn
                Dim vent_str As String = FUNCION.Consulta_string("SELECT ventana_end FROM gstpr_wm_end_ventanas WHERE id_ventana_end = " & vent, "ventana_end")
                cb.Text = vent_str
            End If
        Next

    End Sub

End Class
