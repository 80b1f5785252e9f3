' Records one production step (for example fit-up, tack, weld, cut, flange assembly, torque or
' reset) for the joints selected on the form, using the operation code taken from the clicked
' button. The handler reads the selected joints, date and employees from the form controls, then
' asks desbloqueo_estado which joints may move to the new fabrication phase. For welding it checks
' each joint's WPS through a stored procedure and logs any override the user accepts. It then
' updates existing production records or inserts new ones, advances the fabrication state, writes
' cut-joint records, recalculates spool stages and refreshes the panels. Every exit before the
' writes leaves the database untouched, except the test-requirement resets, which are written
' before the WPS prompts.
Partial Public Class DesgloseProduccionInversiones
    Inherits Form

    ''' <summary>
    ''' Event handler: sender must be a Button, and id_dato of its Text gives the operation code.
    ''' That same button's BackColor and Tag are reset only at the very end, so any early Exit Sub
    ''' leaves it looking selected.
    ''' </summary>
    Private Async Sub guardar_produccion(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)


        Dim btn As New Button
        btn = sender

        Dim tlp_uniones As New TableLayoutPanel
        ' Takes the first TableLayoutPanel in gb_uniones whose Tag is "BTT". If none exists,
        ' tlp_uniones stays an empty new panel, so no joints are collected.
        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If c.Tag = "BTT" Then
                tlp_uniones = c

                Exit For
            End If
        Next

        Dim fecha_proceso As String = ""
        ' Each DateTimePicker in gb_avances overwrites fecha_proceso, so the last one enumerated
        ' wins. With none, the date stays "" and is passed on as is. The format is a four-digit
        ' year, a two-digit month and a two-digit day joined by hyphens.
        For Each ctp As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_avances)
            Dim ctp_fecha As New DateTimePicker
            ctp_fecha = ctp
            Dim fec_f As Date = ctp_fecha.Value
            fecha_proceso = fec_f.ToString("yyyy-MM-dd")
        Next

        ' Both flags are read once, before any prompt, so every record built below uses the same
        ' night-shift and autocomplete choice.
        Dim esTurnoNoche As Boolean = ObtenerTurnoNocheSeleccionado()
        Dim autocompletarFechasPorSoldado As Boolean = ObtenerAutocompletarDesdeSoldadoSeleccionado()

        Dim montajes As New List(Of String)
        ' Joint buttons with Tag 1 are the selected ones, and id_dato of their Text gives the
        ' joint id strings.
        For Each tbt As Button In funciones.ObtenerControles(Of Button)(tlp_uniones)
            Dim btn_aux As New Button
            btn_aux = tbt
            If btn_aux.Tag = 1 Then
                montajes.Add(funciones.id_dato(btn_aux.Text))
            End If
        Next

        Dim fase As Integer
        fase = -1
        Dim id_cod_operario As Integer
        ' The handled codes are 1, 2, 3, 4, 8, 9 and 10. Any other code leaves fase at -1 and
        ' reads no employees.
        id_cod_operario = funciones.id_dato(btn.Text)
        Dim uniones As String
        ' Joining, splitting and re-adding removes duplicates even when one id_dato result already
        ' holds several comma-separated ids. For example, {"12,15","15"} becomes "12,15,15" and
        ' then {"12","15"}. With nothing selected, the split yields one empty string, so montajes
        ' ends as {""}.
        uniones = String.Join(",", montajes)
        Dim uniones_split() As String
        uniones_split = uniones.Split(",")
        montajes.Clear()
        For index = 0 To uniones_split.Count - 1
            If montajes.Contains(uniones_split(index)) = False Then
                montajes.Add(uniones_split(index))
            End If
        Next

        Dim union_bridada As Boolean
        Dim union_no_bridada As Boolean
        union_bridada = funciones.contiene_union_bridada(montajes)
        union_no_bridada = funciones.no_contiene_union_bridada(montajes)

        ' Code 8 goes on only if contiene_union_bridada is true, and codes 1 to 4 only if
        ' no_contiene_union_bridada is true. Codes 9 and 10 skip this check.
        If id_cod_operario = 8 Then
            If union_bridada = False Then
                MsgBox("Hay uniones que no son bridadas/roscadas en la seleccion. Proceso cancelado")
                Exit Sub
            End If
        ElseIf id_cod_operario = 1 Or id_cod_operario = 2 Or id_cod_operario = 3 Or id_cod_operario = 4 Then
            If union_no_bridada = False Then
                MsgBox("Hay uniones bridadas en la seleccion. Proceso cancelado")
                Exit Sub
            End If
        End If

        Dim cuenta_cliente As String
        cuenta_cliente = ""
        Dim data_cuenta_cliente_up As New List(Of Hashtable)

        Dim id_contrato_cliente As Integer = 0
        ' Reads id_grupo_tu from the newest non-deleted contract for the matter into
        ' id_contrato_cliente. TryParse leaves 0 when the result is empty or not numeric.
        Integer.TryParse(funciones.Consulta_string("SELECT id_grupo_tu FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " ORDER BY id_contrato_cliente DESC LIMIT 1", "id_grupo_tu"), id_contrato_cliente)
        ' Set only in case 4, where a group value of 2 switches the cut to the path that writes
        ' only cut records and no production rows.
        Dim es_contesa As Boolean = False

        Dim tubero1 As Integer
        Dim tubero2 As Integer
        Dim soldador1 As Integer
        Dim soldador2 As Integer
        Dim montador1 As Integer
        Dim montador2 As Integer

        ' -1 means "no employee chosen". It is written as is into the production fields for any
        ' slot left empty, for example tubero2 when bt_tub2 is not selected.
        soldador1 = -1
        soldador2 = -1
        tubero1 = -1
        tubero2 = -1
        montador1 = -1
        montador2 = -1

        Dim cuenta As Integer = 0

        ' Maps the operation code to the fabrication phase: 1→2, 2→3, 3→4, 4→5, 8→10, 9→11, 10→1.
        Select Case id_cod_operario
            Case 1
                fase = 2

                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    btn_opa = ctp
                    If btn_opa.Tag = 1 Then
                        ' AccessibleName holds the employee code and is converted implicitly to
                        ' Integer on assignment, so a non-numeric value throws here.
                        If ctp.Name = "bt_tub1" Then
                            tubero1 = btn_opa.AccessibleName
                        ElseIf ctp.Name = "bt_tub2" Then
                            tubero2 = btn_opa.AccessibleName
                        End If
                    End If
                Next
                If tubero1 = -1 Then
                    ' Answering No goes on without a first employee, and -1 is saved as tubero1.
                    If MsgBox("No ha introducido tubero para la/s costura/s seleccionadas. Quiere cancelar el proceso", vbYesNo) = vbYes Then
                        Exit Sub
                    End If
                End If
            ' Reads the same bt_tub1/bt_tub2 buttons as case 1. Later these values are stored as
            ' punteado1/punteado2.
            Case 2
                fase = 3

                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    btn_opa = ctp
                    If btn_opa.Tag = 1 Then
                        If ctp.Name = "bt_tub1" Then
                            tubero1 = btn_opa.AccessibleName
                        ElseIf ctp.Name = "bt_tub2" Then
                            tubero2 = btn_opa.AccessibleName
                        End If
                    End If
                Next
                If tubero1 = -1 Then
                    If MsgBox("No ha introducido soldador para la/s costura/s seleccionadas. Quiere cancelar el proceso", vbYesNo) = vbYes Then
                        Exit Sub
                    End If
                End If
            ' Welding: only the bt_sold buttons count. soldador1 is also the employee checked in
            ' the WPS validation below.
            Case 3
                fase = 4

                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    btn_opa = ctp
                    If btn_opa.Tag = 1 Then
                        If ctp.Name = "bt_sold1" Then
                            soldador1 = btn_opa.AccessibleName
                        ElseIf ctp.Name = "bt_sold2" Then
                            soldador2 = btn_opa.AccessibleName
                        End If
                    End If

                Next
                If soldador1 = -1 Then
                    If MsgBox("No ha introducido soldador para la/s costura/s seleccionadas. Quiere cancelar el proceso", vbYesNo) = vbYes Then
                        Exit Sub
                    End If
                End If
            ' Cut: the InputBox reason goes into the motivo of each cut record, and a cancelled
            ' box gives "".
            Case 4
                fase = 5
                es_contesa = (id_contrato_cliente = 2)
                cuenta_cliente = InputBox("Por indicación del cliente", "MOTIVO DE CORTE DE UNION")


                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    ' bt_contar sets cuenta to 1 when selected. It is deselected whatever its
                    ' state, so the next save starts from 0.
                    If ctp.Name = "bt_contar" Then
                        Dim btn_aux As Button
                        btn_aux = ctp
                        If btn_aux.Tag = 1 Then
                            cuenta = 1
                        End If
                        btn_aux.Tag = 0
                        btn_aux.BackColor = SystemColors.Window
                    End If

                Next
            ' Cases 8 and 9 read the same bt_mont buttons. Case 8 stores them as montador fields
            ' and case 9 as mont_apriete fields.
            Case 8
                fase = 10
                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    btn_opa = ctp
                    If btn_opa.Tag = 1 Then
                        If ctp.Name = "bt_mont1" Then
                            montador1 = btn_opa.AccessibleName
                        ElseIf ctp.Name = "bt_mont2" Then
                            montador2 = btn_opa.AccessibleName
                        End If
                    End If
                Next
                If montador1 = -1 Then
                    If MsgBox("No ha introducido montador para la/s costura/s seleccionadas. Quiere cancelar el proceso", vbYesNo) = vbYes Then
                        Exit Sub
                    End If
                End If
            Case 9
                fase = 11


                For Each ctp As Button In funciones.ObtenerControles(Of Button)(gb_empleados)
                    Dim btn_opa As New Button
                    btn_opa = ctp
                    If btn_opa.Tag = 1 Then
                        If ctp.Name = "bt_mont1" Then
                            montador1 = btn_opa.AccessibleName
                        ElseIf ctp.Name = "bt_mont2" Then
                            montador2 = btn_opa.AccessibleName
                        End If
                    End If
                Next
                If montador1 = -1 Then
                    If MsgBox("No ha introducido montador para la/s costura/s seleccionadas. Quiere cancelar el proceso", vbYesNo) = vbYes Then
                        Exit Sub
                    End If
                End If

            ' Reset: no employees are read, and later every staff, date and night-flag field of
            ' the joint's production record is cleared.
            Case 10
                fase = 1

        End Select
        Dim estados_fab_bd As New List(Of String)

        ' A cut under group 2 takes every selected joint as is. Otherwise only the joints
        ' desbloqueo_estado returns go ahead, and selected joints left out are reported later as
        ' not saved.
        If id_cod_operario = 4 And es_contesa Then
            estados_fab_bd = New List(Of String)(montajes)
        Else
            estados_fab_bd = funciones.desbloqueo_estado("gstpr_wm_estados_fabricacion", fase, montajes)
        End If

        ' Entered when this is not a group-2 cut and either no joint passed or the step is a cut
        ' (fase 5). In both cases the test requirements of all selected joints are reopened.
        If (id_cod_operario = 4 AndAlso es_contesa) = False AndAlso (estados_fab_bd.Count <= 0 Or fase = 5) Then
            If estados_fab_bd.Count <= 0 Then
                Dim dt_aux As New DataTable
                dt_aux = ConsultaDt(funciones, "SELECT id_estado_activo FROM gstpr_wm_datos_estados_union 
WHERE f_eliminar IS NULL AND id_union IN (" & uniones & ")")
                For Each row As DataRow In dt_aux.Rows
                    ' A joint whose id_estado_activo is 3 stops the whole save, as the message
                    ' treats it as annulled.
                    If row("id_estado_activo") = 3 Then
                        MsgBox("Hay uniones anuladas entre las seleccionadas. Proceso cancelado")
                        Exit Sub
                    End If
                Next
                ' On Yes the flow goes on and resets the test data below, even though no joint
                ' passed the state check.
                If MsgBox("Estas uniones se encuentran terminadas y con ensayos aceptados (en caso de continuar con el proceso comuniquelo al departamento de calidad). Desea Continuar?", vbYesNo) <> vbYes Then
                    MsgBox("no hay datos para procesar")
                    Exit Sub
                End If

            End If

            ' Sets id_estado_ensayo to 1 for every selected joint, not just those that passed the
            ' state check.
            funciones.añadir_estado_uniones("update", montajes, 1, "id_estado_ensayo", fecha_proceso)

            '----------------------ESTADO REQUERIDO RI-------------------------------
            Dim dt_end_requerido_r_i_aux As New List(Of Hashtable)
            ' Each returned row carries id_end_requerido_r_i, id_end_requerido and id_end_sector.
            ' The three blocks below each collect one of these columns.
            dt_end_requerido_r_i_aux = funciones.union_requerido_end_req_ri(montajes)

            Dim data_update_end_req_ri As New List(Of Hashtable)

            'obtenemos los end__requerido_r_i unicos 
            Dim dt_end_requerido_r_i As New List(Of String)

            For Each row As Hashtable In dt_end_requerido_r_i_aux
                ' Keeps each non-empty id once. For example, values 7, 7, "", 9 give [7, 9].
                If row("id_end_requerido_r_i") <> "" AndAlso dt_end_requerido_r_i.Contains(row("id_end_requerido_r_i")) = False Then
                    dt_end_requerido_r_i.Add(row("id_end_requerido_r_i"))
                End If
            Next
            If dt_end_requerido_r_i.Count <> 0 Then
                For Each row As String In dt_end_requerido_r_i
                    ' Reopens each requirement record: remesa and informe are set to the "Null"
                    ' literal and cerrado to "0", stamped with the user and time.
                    Dim data_act_aux As New Hashtable From {
                    {"id_end_requerido_r_i", row},
                    {"id_end_remesa", "Null"},
                    {"id_end_informe", "Null"},
                    {"cerrado", "0"},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }

                    data_update_end_req_ri.Add(data_act_aux)
                Next
                ' Each history-keeping update is awaited in turn, so the records are written in
                ' order: r_i, then requerido, then sector.
                Await funciones.update_manteniendo_historico(data_update_end_req_ri, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "guardar_produccion")
            End If
            '----------------------------------------------------------------------------



            '---------------ASI DE REQUERIDO----------------------
            Dim data_update_end_req As New List(Of Hashtable)

            'obtenemos los end_requerido unicos 
            Dim dt_end_requerido As New List(Of String)

            For Each row As Hashtable In dt_end_requerido_r_i_aux
                If row("id_end_requerido") <> "" AndAlso dt_end_requerido.Contains(row("id_end_requerido")) = False Then
                    dt_end_requerido.Add(row("id_end_requerido"))
                End If
            Next
            If dt_end_requerido.Count <> 0 Then
                For Each row As String In dt_end_requerido
                    ' Each distinct requirement goes back to liberado "0".
                    Dim data_act_aux As New Hashtable From {
                    {"id_end_requerido", row},
                    {"liberado", "0"},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }

                    data_update_end_req.Add(data_act_aux)
                Next
                Await funciones.update_manteniendo_historico(data_update_end_req, "gstpr_wm_end_requeridos", "id_end_requerido", "guardar_produccion")
            End If

            '----------------------------------------------------------------------

            '---crear ensayo------
            'las condiciones para que se cree o no ya estan con el campo crear de la tabla de gstpr_wm_end_requerimientos
            '---------------------

            Dim data_update_end_sector As New List(Of Hashtable)
            ' Same dedupe as above, for the sector ids, which get resultado "0" and lose their r_i
            ' link.
            Dim dt_end_sector As New List(Of String)

            For Each row As Hashtable In dt_end_requerido_r_i_aux
                If row("id_end_sector") <> "" AndAlso dt_end_sector.Contains(row("id_end_sector")) = False Then
                    dt_end_sector.Add(row("id_end_sector"))
                End If
            Next
            If dt_end_sector.Count <> 0 Then
                For Each row As String In dt_end_sector
                    Dim data_act_aux As New Hashtable From {
                    {"id_end_sector", row},
                    {"id_end_requerido_r_i", "Null"},
                    {"resultado", "0"},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }

                    data_update_end_sector.Add(data_act_aux)
                Next
                Await funciones.update_manteniendo_historico(data_update_end_sector, "gstpr_wm_end_sectores", "id_end_sector", "guardar_produccion")
            End If

            '----------------------------------------------------------------------
        End If

        ' The selected welding process is sent to the stored procedure and saved with the weld
        ' fields.
        Dim proceso_soldadura As String = ObtenerProcesoSoldaduraSeleccionado()

        ' These maps are keyed by joint id with a case-insensitive comparer. They are filled only
        ' for joints the procedure accepts (ok = 1) and feed the wps column and the final summary.
        Dim data_wps_homologado_x_union As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim data_id_homologacion_x_union As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim data_id_wps_homologado_x_union As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim data_wps_compatibles_x_union As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim data_procedimiento_homologado_soldador_x_union As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim data_procedimiento_requerido_union_x_union As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim data_tipo_compatibilidad_proceso_x_union As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim data_wps_no_homologado_log As New List(Of Hashtable)

        If id_cod_operario = 3 Then
            For Each id_union_valida As String In estados_fab_bd
                ' One procedure call per joint that passed. Only soldador1 is checked, with the
                ' process date and the selected process. The last argument is NULL.
                Dim sql_wps As String = "CALL sp_validar_wps_soldador_union(" & id_union_valida & ", " & soldador1 & ", '" & fecha_proceso & "', '" & proceso_soldadura & "', NULL);"
                Dim dt_wps_val As DataTable = ConsultaDt(funciones, sql_wps)

                ' No result: declining aborts the whole save before any production row is written.
                ' Accepting logs the override with no required WPS.
                If dt_wps_val Is Nothing OrElse dt_wps_val.Rows.Count = 0 Then
                    Dim msg_error_wps As String = "No se pudo validar WPS para la unión " & id_union_valida & "." & vbCrLf & "¿Desea continuar guardando la producción igualmente?"
                    If Not MostrarConfirmacionNoCompatible("Validación WPS", msg_error_wps) Then
                        Exit Sub
                    End If
                    Dim auxLogError As New Hashtable From {
                        {"id_union", id_union_valida},
                        {"cod_empleado", soldador1},
                        {"id_wps_requerido", "Null"},
                        {"f_soldado", fecha_proceso},
                        {"proceso_soldadura", proceso_soldadura},
                        {"mensaje_validacion", "No se pudo validar WPS (sin respuesta del procedimiento)."},
                        {"decision_guardar", 1},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    data_wps_no_homologado_log.Add(auxLogError)
                Else
                    ' ok and mensaje are read without checks, so the procedure must return them.
                    ' Every other column is optional and falls back to "" or 0 when it is missing
                    ' or DBNull.
                    Dim wps_ok As Integer = Convert.ToInt32(dt_wps_val.Rows(0)("ok"))
                    Dim wps_mensaje As String = Convert.ToString(dt_wps_val.Rows(0)("mensaje"))
                    Dim wps_id_homologacion As Integer = 0
                    If dt_wps_val.Columns.Contains("id_homologacion") AndAlso dt_wps_val.Rows(0)("id_homologacion") IsNot DBNull.Value Then
                        Integer.TryParse(Convert.ToString(dt_wps_val.Rows(0)("id_homologacion")), wps_id_homologacion)
                    End If
                    Dim wss_wps_compatibles As String = ""
                    If dt_wps_val.Columns.Contains("wps_compatibles") AndAlso dt_wps_val.Rows(0)("wps_compatibles") IsNot DBNull.Value Then
                        wss_wps_compatibles = Convert.ToString(dt_wps_val.Rows(0)("wps_compatibles"))
                    End If
                    Dim wps_requeridos_union_texto As String = ""
                    If dt_wps_val.Columns.Contains("wps_requeridos_union_texto") AndAlso dt_wps_val.Rows(0)("wps_requeridos_union_texto") IsNot DBNull.Value Then
                        wps_requeridos_union_texto = Convert.ToString(dt_wps_val.Rows(0)("wps_requeridos_union_texto"))
                    End If
                    Dim wps_homologados_soldador_texto As String = ""
                    If dt_wps_val.Columns.Contains("wps_homologados_soldador_texto") AndAlso dt_wps_val.Rows(0)("wps_homologados_soldador_texto") IsNot DBNull.Value Then
                        wps_homologados_soldador_texto = Convert.ToString(dt_wps_val.Rows(0)("wps_homologados_soldador_texto"))
                    End If
                    Dim wps_compatibles_texto As String = ""
                    If dt_wps_val.Columns.Contains("wps_compatibles_texto") AndAlso dt_wps_val.Rows(0)("wps_compatibles_texto") IsNot DBNull.Value Then
                        wps_compatibles_texto = Convert.ToString(dt_wps_val.Rows(0)("wps_compatibles_texto"))
                    End If
                    Dim procedimiento_homologado_soldador_texto As String = ""
                    If dt_wps_val.Columns.Contains("procedimiento_homologado") AndAlso dt_wps_val.Rows(0)("procedimiento_homologado") IsNot DBNull.Value Then
                        procedimiento_homologado_soldador_texto = Convert.ToString(dt_wps_val.Rows(0)("procedimiento_homologado"))
                    End If
                    Dim procedimiento_requerido_union_texto As String = ""
                    If dt_wps_val.Columns.Contains("procedimiento_requerido") AndAlso dt_wps_val.Rows(0)("procedimiento_requerido") IsNot DBNull.Value Then
                        procedimiento_requerido_union_texto = Convert.ToString(dt_wps_val.Rows(0)("procedimiento_requerido"))
                    End If
                    Dim id_wps_homologado_solo As Integer = 0
                    If dt_wps_val.Columns.Contains("id_wps_homologado") AndAlso dt_wps_val.Rows(0)("id_wps_homologado") IsNot DBNull.Value Then
                        Integer.TryParse(Convert.ToString(dt_wps_val.Rows(0)("id_wps_homologado")), id_wps_homologado_solo)
                    End If
                    Dim tipo_compatibilidad_proceso As String = ""
                    If dt_wps_val.Columns.Contains("tipo_compatibilidad_proceso") AndAlso dt_wps_val.Rows(0)("tipo_compatibilidad_proceso") IsNot DBNull.Value Then
                        tipo_compatibilidad_proceso = Convert.ToString(dt_wps_val.Rows(0)("tipo_compatibilidad_proceso"))
                    End If

                    ' Not accepted: the detail text lists the required WPS and the welder's
                    ' homologated WPS. If the procedure sent no homologated list, the text falls
                    ' back to ObtenerWpsHomologadosTextoSoldador. For compatible WPS it prefers
                    ' wps_compatibles_texto over the raw wps_compatibles.
                    If wps_ok <> 1 Then
                        Dim detalles_no_homologado As String = ""
                        Dim id_wps_requerido_no_ok As Integer = 0
                        If dt_wps_val.Columns.Contains("id_wps_requerido") AndAlso dt_wps_val.Rows(0)("id_wps_requerido") IsNot DBNull.Value Then
                            Integer.TryParse(Convert.ToString(dt_wps_val.Rows(0)("id_wps_requerido")), id_wps_requerido_no_ok)
                        End If

                        If wps_requeridos_union_texto <> "" Then
                            detalles_no_homologado &= vbCrLf & "WPS requeridos unión: " & wps_requeridos_union_texto
                        End If
                        If wps_homologados_soldador_texto <> "" Then
                            detalles_no_homologado &= vbCrLf & "WPS homologados soldador: " & wps_homologados_soldador_texto
                        Else
                            Dim wps_homologados_soldador_directo As String = ObtenerWpsHomologadosTextoSoldador(soldador1)
                            If wps_homologados_soldador_directo <> "" Then
                                detalles_no_homologado &= vbCrLf & "WPS homologados soldador: " & wps_homologados_soldador_directo
                            End If
                        End If
                        If wps_compatibles_texto <> "" Then
                            detalles_no_homologado &= vbCrLf & "WPS compatibles: " & wps_compatibles_texto
                        ElseIf wss_wps_compatibles <> "" Then
                            detalles_no_homologado &= vbCrLf & "WPS compatibles: " & wss_wps_compatibles
                        End If

                        ' If any detail line exists, the procedure message is replaced by "No
                        ' compatible." plus the details. Otherwise the procedure message is shown.
                        Dim mensaje_confirmacion As String = wps_mensaje
                        If detalles_no_homologado <> "" Then
                            mensaje_confirmacion = "No compatible."
                            mensaje_confirmacion &= detalles_no_homologado
                        End If
                        mensaje_confirmacion &= vbCrLf & "¿Desea continuar guardando la producción igualmente?"

                        If Not MostrarConfirmacionNoCompatible("Validación WPS", mensaje_confirmacion) Then
                            Exit Sub
                        End If

                        ' A positive required id is boxed as Object so both If branches share a
                        ' type. Otherwise the "Null" literal is stored.
                        Dim auxLogNoOk As New Hashtable From {
                            {"id_union", id_union_valida},
                            {"cod_empleado", soldador1},
                            {"id_wps_requerido", If(id_wps_requerido_no_ok > 0, CType(id_wps_requerido_no_ok, Object), "Null")},
                            {"f_soldado", fecha_proceso},
                            {"proceso_soldadura", proceso_soldadura},
                            {"mensaje_validacion", If(wps_mensaje, "")},
                            {"decision_guardar", 1},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                        data_wps_no_homologado_log.Add(auxLogNoOk)
                    Else
                        ' id_wps must be present when ok is 1.
                        Dim id_wps_detectado As Integer = Convert.ToInt32(dt_wps_val.Rows(0)("id_wps"))
                        Dim id_union_entera As Integer = 0
                        Integer.TryParse(id_union_valida, id_union_entera)

                        Dim id_wps_preferido As Integer = 0
                        ' A preferred WPS from _wpsIdPorUnion replaces the detected one only when
                        ' it is positive, the joint is marked in _wpsRequiereSeleccionManualUnion,
                        ' and EsIdWpsEnCompatibles finds it in the compatible list. For example,
                        ' detected 40 and preferred 42 in the list saves 42. A non-numeric joint
                        ' id stays 0 and skips this.
                        If id_union_entera > 0 AndAlso _wpsIdPorUnion.TryGetValue(id_union_entera, id_wps_preferido) Then
                            If id_wps_preferido > 0 AndAlso _wpsRequiereSeleccionManualUnion.Contains(id_union_entera) _
                               AndAlso EsIdWpsEnCompatibles(id_wps_preferido, wss_wps_compatibles) Then
                                id_wps_detectado = id_wps_preferido
                            End If
                        End If

                        ' Indexer assignment, so a repeated joint id overwrites the entry instead
                        ' of throwing.
                        data_wps_homologado_x_union(id_union_valida) = id_wps_detectado
                        If wps_id_homologacion > 0 Then
                            data_id_homologacion_x_union(id_union_valida) = wps_id_homologacion
                        End If
                        If id_wps_homologado_solo > 0 Then
                            data_id_wps_homologado_x_union(id_union_valida) = id_wps_homologado_solo
                        End If
                        If wss_wps_compatibles <> "" Then
                            data_wps_compatibles_x_union(id_union_valida) = wss_wps_compatibles
                        End If
                        If procedimiento_homologado_soldador_texto <> "" Then
                            data_procedimiento_homologado_soldador_x_union(id_union_valida) = procedimiento_homologado_soldador_texto
                        End If
                        If procedimiento_requerido_union_texto <> "" Then
                            data_procedimiento_requerido_union_x_union(id_union_valida) = procedimiento_requerido_union_texto
                        End If
                        If tipo_compatibilidad_proceso <> "" Then
                            data_tipo_compatibilidad_proceso_x_union(id_union_valida) = tipo_compatibilidad_proceso
                        End If
                    End If
                End If
            Next

            ' The override log is written before the production rows, so it stays even if the
            ' later save fails.
            If data_wps_no_homologado_log.Count > 0 Then
                funciones.insert_multiple_tabla(data_wps_no_homologado_log, "DodoM_wps_no_homologado_log")
            End If
        End If

        Dim dt_uniones_produccion As New DataTable
        Dim uniones_pendientes As String
        ' Loads the existing production records of the joints that passed. Joints with a record
        ' are updated and the rest get new rows.
        uniones_pendientes = String.Join(",", estados_fab_bd)
        dt_uniones_produccion = ConsultaDt(funciones, "SELECT p.id_datos_produccion_union, p.id_union, p.soldador1, p.soldador2, p.fecha_soldado, 
p.tubero1, p.tubero2, p.fecha_armado, p.punteado1, p.punteado2, p.fecha_punteado, p.montador1, p.montador2, p.proceso_soldadura, p.cuenta 
FROM gstpr_wm_datos_produccion_union as p WHERE p.f_eliminar IS NULL AND p.id_union IN (" & uniones_pendientes & ");")

        Dim dt_update_produccion As New List(Of Hashtable)
        Dim dt_select_produccion As New List(Of Hashtable)
        Dim dt_select_produccion_unir As New List(Of Hashtable)

        For Each row As DataRow In dt_uniones_produccion.Rows
            ' Copies only what the loop and the Completar helpers need from the existing record.
            Dim aux_produccion_unir As New Hashtable From {
                {"id_datos_produccion_union", row("id_datos_produccion_union")},
                {"id_union", row("id_union")},
                {"fecha_armado", row("fecha_armado")},
                {"fecha_punteado", row("fecha_punteado")},
                {"cuenta", row("cuenta")}
            }
            dt_select_produccion_unir.Add(aux_produccion_unir)
        Next

        ' Gathers one cod_union UPDATE per cut joint, each new statement put in front, and runs
        ' them all in one call later.
        Dim act_conctesa As String = ""

        Dim uniones_produccion As New List(Of String)
        For Each row_sel_produccion As Hashtable In dt_select_produccion_unir
            ' Update rows are keyed by id_datos_produccion_union. Only the columns added per code
            ' are changed.
            Dim aux_hs_produccion As New Hashtable From {
                {"id_datos_produccion_union", row_sel_produccion("id_datos_produccion_union")},
                {"e_crear", _auth_id},
                {"f_crear", Now}
            }
            Select Case id_cod_operario
                Case 1
                    aux_hs_produccion.Add("tubero1", tubero1)
                    aux_hs_produccion.Add("tubero2", tubero2)
                    aux_hs_produccion.Add("fecha_armado", fecha_proceso)
                    aux_hs_produccion.Add("is_armado_noche", ValorFlagTurnoNoche(esTurnoNoche))

                Case 2
                    aux_hs_produccion.Add("punteado1", tubero1)
                    aux_hs_produccion.Add("punteado2", tubero2)
                    aux_hs_produccion.Add("fecha_punteado", fecha_proceso)
                    aux_hs_produccion.Add("is_punteado_noche", ValorFlagTurnoNoche(esTurnoNoche))
                    ' Passes the existing record, so the helper can consult its stored dates. The
                    ' insert loop passes Nothing.
                    CompletarFechaArmadoDesdePunteado(aux_hs_produccion, row_sel_produccion, fecha_proceso, tubero1, esTurnoNoche)

                Case 3
                    aux_hs_produccion.Add("soldador1", soldador1)
                    aux_hs_produccion.Add("soldador2", soldador2)
                    aux_hs_produccion.Add("fecha_soldado", fecha_proceso)
                    aux_hs_produccion.Add("is_soldado_noche", ValorFlagTurnoNoche(esTurnoNoche))
                    aux_hs_produccion.Add("proceso_soldadura", proceso_soldadura)
                    If autocompletarFechasPorSoldado Then
                        CompletarFechasArmadoPunteadoDesdeSoldado(aux_hs_produccion, row_sel_produccion, fecha_proceso, soldador1, esTurnoNoche)
                    End If
                    ' Only joints with an accepted WPS get the wps column, and the others keep
                    ' their stored value. Convert.ToString is needed because the map keys are
                    ' strings.
                    If data_wps_homologado_x_union.ContainsKey(Convert.ToString(row_sel_produccion("id_union"))) Then
                        aux_hs_produccion.Add("wps", data_wps_homologado_x_union(Convert.ToString(row_sel_produccion("id_union"))))
                    End If

                Case 4
                    ' Outside group 2, the stored cuenta grows by 0 or 1 (for example 2 becomes 3
                    ' with bt_contar selected), and "C" is appended to cod_union. Both kinds of
                    ' cut produce a cut record.
                    If es_contesa = False Then
                        Dim valor As Integer
                        valor = row_sel_produccion("cuenta") + cuenta
                        aux_hs_produccion.Add("cuenta", valor)
                        act_conctesa = "UPDATE gstpr_wm_uniones SET cod_union = CONCAT(cod_union, 'C') WHERE id_union = " & row_sel_produccion("id_union") & ";" & act_conctesa
                    End If
                    Dim aux_cont_cliente As New Hashtable From {
                        {"id_union", row_sel_produccion("id_union")},
                        {"cuenta_cliente", cuenta.ToString},
                        {"motivo", cuenta_cliente},
                        {"is_cortada", "1"},
                        {"f_corte", fecha_proceso},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    data_cuenta_cliente_up.Add(aux_cont_cliente)
                'GUARDAMOS DATOS PARA LA TABLA DE UNIONES CORTADAS FUERA DEL BUCLE
                Case 8
                    aux_hs_produccion.Add("montador1", montador1)
                    aux_hs_produccion.Add("montador2", montador2)
                    aux_hs_produccion.Add("fecha_embridado", fecha_proceso)

                Case 9
                    aux_hs_produccion.Add("mont_apriete1", montador1)
                    aux_hs_produccion.Add("mont_apriete2", montador2)
                    aux_hs_produccion.Add("fecha_apriete", fecha_proceso)

                Case 10
                    ' Every staff, date and night-flag field is set to the "Null" literal. cuenta,
                    ' proceso_soldadura and wps are not included.
                    aux_hs_produccion.Add("tubero1", "Null")
                    aux_hs_produccion.Add("tubero2", "Null")
                    aux_hs_produccion.Add("fecha_armado", "Null")
                    aux_hs_produccion.Add("is_armado_noche", "Null")
                    aux_hs_produccion.Add("punteado1", "Null")
                    aux_hs_produccion.Add("punteado2", "Null")
                    aux_hs_produccion.Add("fecha_punteado", "Null")
                    aux_hs_produccion.Add("is_punteado_noche", "Null")
                    aux_hs_produccion.Add("soldador1", "Null")
                    aux_hs_produccion.Add("soldador2", "Null")
                    aux_hs_produccion.Add("fecha_soldado", "Null")
                    aux_hs_produccion.Add("is_soldado_noche", "Null")
                    aux_hs_produccion.Add("montador1", "Null")
                    aux_hs_produccion.Add("montador2", "Null")
                    aux_hs_produccion.Add("fecha_embridado", "Null")
                    aux_hs_produccion.Add("mont_apriete1", "Null")
                    aux_hs_produccion.Add("mont_apriete2", "Null")
                    aux_hs_produccion.Add("fecha_apriete", "Null")

            End Select
            ' A group-2 cut writes no production row, only the cut record.
            If (id_cod_operario = 4 AndAlso es_contesa) = False Then
                dt_update_produccion.Add(aux_hs_produccion)
            End If
            ' Remembers which joints already have a record, so the next loop inserts only the
            ' missing ones.
            uniones_produccion.Add(row_sel_produccion("id_union"))
        Next


        ' Joints that passed but have no production record get a new row keyed by id_union, with
        ' the same fields per code.
        For Each union As String In estados_fab_bd
            If uniones_produccion.Contains(union) = False Then
                Dim aux_hs_produccion As New Hashtable From {
                    {"id_union", union},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }

                Select Case id_cod_operario
                    Case 1
                        aux_hs_produccion.Add("tubero1", tubero1)
                        aux_hs_produccion.Add("tubero2", tubero2)
                        aux_hs_produccion.Add("fecha_armado", fecha_proceso)
                        aux_hs_produccion.Add("is_armado_noche", ValorFlagTurnoNoche(esTurnoNoche))

                    Case 2
                        aux_hs_produccion.Add("punteado1", tubero1)
                        aux_hs_produccion.Add("punteado2", tubero2)
                        aux_hs_produccion.Add("fecha_punteado", fecha_proceso)
                        aux_hs_produccion.Add("is_punteado_noche", ValorFlagTurnoNoche(esTurnoNoche))
                        ' Nothing is passed because the joint has no stored record to take dates
                        ' from.
                        CompletarFechaArmadoDesdePunteado(aux_hs_produccion, Nothing, fecha_proceso, tubero1, esTurnoNoche)

                    Case 3
                        aux_hs_produccion.Add("soldador1", soldador1)
                        aux_hs_produccion.Add("soldador2", soldador2)
                        aux_hs_produccion.Add("fecha_soldado", fecha_proceso)
                        aux_hs_produccion.Add("is_soldado_noche", ValorFlagTurnoNoche(esTurnoNoche))
                        aux_hs_produccion.Add("proceso_soldadura", proceso_soldadura)
                        If autocompletarFechasPorSoldado Then
                            CompletarFechasArmadoPunteadoDesdeSoldado(aux_hs_produccion, Nothing, fecha_proceso, soldador1, esTurnoNoche)
                        End If
                        If data_wps_homologado_x_union.ContainsKey(union) Then
                            aux_hs_produccion.Add("wps", data_wps_homologado_x_union(union))
                        End If

                    Case 4
                        If es_contesa = False Then
                            ' A new record starts its cuenta at the 0 or 1 chosen by bt_contar.
                            aux_hs_produccion.Add("cuenta", cuenta)
                            act_conctesa = "UPDATE gstpr_wm_uniones SET cod_union = CONCAT(cod_union, 'C') WHERE id_union = " & union & ";" & act_conctesa
                        End If
                        Dim aux_cont_cliente As New Hashtable From {
                            {"id_union", union},
                            {"cuenta_cliente", cuenta.ToString},
                            {"motivo", cuenta_cliente},
                            {"is_cortada", "1"},
                            {"f_corte", fecha_proceso},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                        data_cuenta_cliente_up.Add(aux_cont_cliente)

                    Case 8
                        aux_hs_produccion.Add("montador1", montador1)
                        aux_hs_produccion.Add("montador2", montador2)
                        aux_hs_produccion.Add("fecha_embridado", fecha_proceso)

                    Case 9
                        aux_hs_produccion.Add("mont_apriete1", montador1)
                        aux_hs_produccion.Add("mont_apriete2", montador2)
                        aux_hs_produccion.Add("fecha_apriete", fecha_proceso)

                End Select
                If (id_cod_operario = 4 AndAlso es_contesa) = False Then
                    dt_select_produccion.Add(aux_hs_produccion)
                End If
            End If
        Next

        'actualizamos las uniones contesa

        Dim guardadoProduccionOk As Boolean = (id_cod_operario = 4 AndAlso es_contesa)
        ' Stays True when nothing is written, as in a group-2 cut. Updates fail on a result of 0
        ' or less, but an insert fails only on a negative result. The insert is skipped once the
        ' update has failed.
        Dim updateCorrecto As Boolean = True

        If dt_update_produccion.Count > 0 Then
            Dim resultUpdate As Integer = funciones.update_insert_select_multiple_tabla(dt_update_produccion, "gstpr_wm_datos_produccion_union", "id_datos_produccion_union")
            If resultUpdate <= 0 Then
                updateCorrecto = False
            End If
        End If

        If updateCorrecto AndAlso dt_select_produccion.Count > 0 Then
            Dim resultInsert As Integer = funciones.insert_multiple_tabla(dt_select_produccion, "gstpr_wm_datos_produccion_union")
            If resultInsert < 0 Then
                updateCorrecto = False
            End If
        End If

        ' For a group-2 cut this is skipped. Otherwise the phase advances only when the writes
        ' succeeded and at least one row was built for the joints that passed.
        If Not guardadoProduccionOk Then
            Dim huboRegistrosProduccion As Boolean = dt_update_produccion.Count > 0 OrElse dt_select_produccion.Count > 0
            If Not updateCorrecto OrElse (estados_fab_bd.Count > 0 AndAlso Not huboRegistrosProduccion) Then
                MsgBox("No se ha podido guardar la producción. No se actualiza el estado de fabricación.")
            ElseIf estados_fab_bd.Count > 0 Then
                ' Advances only the joints that passed the state check, not every selected joint.
                funciones.añadir_estado_uniones("update", estados_fab_bd, fase, "id_estado_fabricacion", fecha_proceso)
            End If
        End If

        'actualizamos si hay union contesa

        ' Eliminar posibles duplicados del histórico para un mismo id_union
        Dim lista_unica_unioncortada As New List(Of Hashtable)
        ' Keeps the first cut record per joint id, compared without case, and drops blank ids.
        Dim set_ids_vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each item As Hashtable In data_cuenta_cliente_up
            If item IsNot Nothing AndAlso item.ContainsKey("id_union") Then
                Dim id As String = Convert.ToString(item("id_union"))
                If Not String.IsNullOrWhiteSpace(id) AndAlso Not set_ids_vistos.Contains(id) Then
                    set_ids_vistos.Add(id)
                    lista_unica_unioncortada.Add(item)
                End If
            End If
        Next

        ' The cod_union suffix and the cut records are written only if the production writes did
        ' not fail.
        If act_conctesa <> "" AndAlso updateCorrecto Then
            funciones.ejecutar_update(act_conctesa)
        End If

        If lista_unica_unioncortada.Count > 0 AndAlso updateCorrecto Then
            funciones.insert_multiple_tabla(lista_unica_unioncortada, "gstpr_wm_datos_uniones_cortadas")
        End If

        ' Spool stages are recalculated after tack, weld and reset. The reset passes
        ' "PRODUCCION_BORRADA" as the end code.
        If id_cod_operario = 2 OrElse id_cod_operario = 3 OrElse id_cod_operario = 10 Then
            If estados_fab_bd.Count > 0 Then
                Dim cod_end As String = Nothing
                If id_cod_operario = 10 Then cod_end = "PRODUCCION_BORRADA"
                SpoolEtapasRecalc.RecalcularTramosPorUniones(estados_fab_bd, _auth_id, cod_end)
            End If
        End If

        Dim resumen_compatibilidad_wps As String = ""
        ' The summary counts a joint as partial when its type is PARCIAL_GTAW_SMAW and as total
        ' for any other type. A joint with no type is counted in neither, but its detail line
        ' shows TOTAL. For example, 5 joints with 3 TOTAL, 1 partial and 1 untyped give 3 and 1.
        If id_cod_operario = 3 AndAlso data_wps_homologado_x_union.Count > 0 Then
            Dim uniones_con_wps As Integer = data_wps_homologado_x_union.Count
            Dim uniones_total_compatible As Integer = 0
            Dim uniones_parcial_gtaw_smaw As Integer = 0

            For Each kv_tipo_compat In data_tipo_compatibilidad_proceso_x_union
                If String.Equals(kv_tipo_compat.Value, "PARCIAL_GTAW_SMAW", StringComparison.OrdinalIgnoreCase) Then
                    uniones_parcial_gtaw_smaw += 1
                Else
                    uniones_total_compatible += 1
                End If
            Next

            Dim detalle_unioness As New List(Of String)
            ' At most 12 detail lines. For example, 15 joints give 12 lines and then "... (3
            ' uniones más)".
            Dim limite_detalle As Integer = 12
            For Each kv_wps As KeyValuePair(Of String, Integer) In data_wps_homologado_x_union
                If detalle_unioness.Count >= limite_detalle Then Exit For
                Dim id_union_det As String = kv_wps.Key
                Dim id_wps_det As Integer = kv_wps.Value
                Dim id_wps_homologado_det As String = If(data_id_wps_homologado_x_union.ContainsKey(id_union_det), data_id_wps_homologado_x_union(id_union_det).ToString(), "-")
                Dim proc_hom_det As String = If(data_procedimiento_homologado_soldador_x_union.ContainsKey(id_union_det), data_procedimiento_homologado_soldador_x_union(id_union_det), "")
                Dim proc_req_det As String = If(data_procedimiento_requerido_union_x_union.ContainsKey(id_union_det), data_procedimiento_requerido_union_x_union(id_union_det), "")
                Dim tipo_compat_det As String = If(data_tipo_compatibilidad_proceso_x_union.ContainsKey(id_union_det), data_tipo_compatibilidad_proceso_x_union(id_union_det), "TOTAL")

                detalle_unioness.Add("• Unión " & id_union_det & ": homologado=" & id_wps_homologado_det & " (" & proc_hom_det & ") -> requerido=" & id_wps_det.ToString() & " (" & proc_req_det & ") [" & tipo_compat_det & "]")
            Next

            resumen_compatibilidad_wps = vbCrLf & vbCrLf &
                                         "Resumen casación WPS:" & vbCrLf &
                                         "• Uniones con WPS casado: " & uniones_con_wps.ToString & vbCrLf &
                                         "• Compatibilidad TOTAL: " & uniones_total_compatible.ToString & vbCrLf &
                                         "• Compatibilidad PARCIAL GTAW+SMAW: " & uniones_parcial_gtaw_smaw.ToString & vbCrLf &
                                         String.Join(vbCrLf, detalle_unioness)

            If uniones_con_wps > limite_detalle Then
                resumen_compatibilidad_wps &= vbCrLf & "• ... (" & (uniones_con_wps - limite_detalle).ToString & " uniones más)"
            End If
        End If

        Dim guardadoOk As Boolean = True
        Dim mensaje As String
        ' Failure if the writes failed (except a group-2 cut). Otherwise partial if fewer joints
        ' passed than were selected, for example 3 of 5. For welding, success also requires an
        ' accepted WPS for every joint that passed. This flag then decides whether the lot is
        ' refreshed.
        If (id_cod_operario <> 4 OrElse es_contesa = False) AndAlso Not updateCorrecto Then
            mensaje = "No se ha podido guardar la producción. No se actualizó el estado de fabricación."
            guardadoOk = False
        ElseIf montajes.Count > estados_fab_bd.Count Then
            mensaje = "Algunas uniones no se han guardado. Compruebe estado en listado." & resumen_compatibilidad_wps
            guardadoOk = False
        Else
            mensaje = "El proceso se ha concluido correctamente." & resumen_compatibilidad_wps
            If id_cod_operario = 3 Then
                guardadoOk = estados_fab_bd.Count > 0 AndAlso data_wps_homologado_x_union.Count = estados_fab_bd.Count
            End If
        End If
        MostrarAvisoTemporal("Proceso producción", mensaje, 5000, guardadoOk)
        Dim gb_producion_union As New TableLayoutPanel
        Dim tlp_isop As New TableLayoutPanel

        ' The isometric whose button has Tag 1 gives id_opa. With several selected the last one
        ' wins, and with none id_opa stays 0.
        For Each aux As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_isometricos)
            If aux.Name = "tlp_isometricos" Then
                tlp_isop = aux
            End If
        Next

        Dim id_opa As Integer
        For Each opa As Control In funciones.ObtenerControles(Of Button)(tlp_isop)
            Dim btn_emp As New Button
            If opa.Tag = 1 Then
                btn_emp = opa
                id_opa = funciones.id_dato(btn_emp.Text)
            End If

        Next

        ' In lot mode after welding, the lot is updated only when guardadoOk is true.
        If ModoLoteConsulta3 AndAlso id_cod_operario = 3 Then
            If guardadoOk Then
                ActualizarLoteTrasGuardarSoldado(estados_fab_bd)
            End If
        End If

        ' The new progress panel is added to gb_avances_union without removing any earlier one.
        gb_producion_union = CrearTlpAvancesProduccionUnion(id_opa)
        gb_avances_union.Controls.Add(gb_producion_union)
        If ModoLoteConsulta3 AndAlso id_cod_operario = 3 Then
            If guardadoOk <> False Then
                RefrescarUnionesIsometricoActivoLote()
            End If
        ElseIf ModoLoteConsulta3 = False Then
            ' Outside lot mode, bt_avance_tarea shows the task progress recalculated for
            ' id_tipificado_tarea.
            For Each ent As Control In funciones.ObtenerControles(Of Button)(gb_tareas)
                Dim btn_pru As New Button
                If ent.Name = "bt_avance_tarea" Then
                    btn_pru = ent
                    btn_pru.Text = calculo_avance_tarea(id_tipificado_tarea) & " %"
                End If
            Next
        End If

        ' Deselects the clicked button. This is reached only when no earlier check has exited.
        btn.BackColor = SystemColors.Control
        btn.Tag = 0

    End Sub

End Class
