Imports System.Drawing.Text

Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

#Region "Declaraciones"

    'VARIABLE GLOBAL CON EL ID DEL CLIENTE

#End Region

#Region "Private Sub"
    ''' <summary>
    ''' Runs for an equipment button. With rb_configurar checked, it clears every phase button and
    ''' marks those already applied to this equipment green with Tag 1, so saving phases starts from
    ''' the stored state. gb_multifuncional is removed from the layout in either case.
    ''' </summary>
    Private Sub equipo_modo_configurar(sender As Object, e As EventArgs)
        'Instanciamos clase de funciones
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Recuperamos datos del boton
        Dim bt_equipos As New Button
        bt_equipos = CType(sender, Button)
        Dim id_unidad_equipo = ObtenerIdUnidadEquipoBoton(bt_equipos)

        'Buscamos el RB de Forma Parte
        Dim rb_configurar_produccion As New RadioButton
        For Each control As Control In Funciones.ObtenerControles(Of RadioButton)(gb_configuracion)
            If control.Name = "rb_configurar" Then
                rb_configurar_produccion = CType(control, RadioButton)
                Exit For
            End If
        Next

        'Buscamos las fases aplicadas para marcar los botones
        Dim lista_fases_aplicadas As New List(Of String)
        lista_fases_aplicadas = Funciones.consulta_lista_string_campo_definido("SELECT id_fase_tipo_equipo FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND id_unidad_equipo = " & id_unidad_equipo & ";", "id_fase_tipo_equipo")

        'Si activamos el radio button, obtenemos el id_tipo del equipo seleccionado
        If rb_configurar_produccion.Checked Then
            Dim tlp_fases As New TableLayoutPanel
            For Each control As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
                If control.Name = "tlp_fases" Then
                    tlp_fases = CType(control, TableLayoutPanel)
                    Exit For
                End If
            Next

            'Eliminamos los colores, tags de todos los botones de fases
            For Each control In Funciones.ObtenerControles(Of Button)(tlp_fases)
                Dim bt_list As New Button
                bt_list = CType(control, Button)
                ' Tag 0 clears the selection left by the previous equipment, since
                ' guardar_fases_equipo only collects phase buttons with Tag 1.
                bt_list.BackColor = SystemColors.Control
                bt_list.Tag = 0
            Next

            'Marcamos con un color verde las que ya este aplicadas
            For Each fase_aplicada In lista_fases_aplicadas
                For Each control In Funciones.ObtenerControles(Of Button)(tlp_fases)
                    Dim bt_fase As New Button
                    bt_fase = CType(control, Button)
                    If Funciones.id_dato(bt_fase.Text) = fase_aplicada Then
                        bt_fase.BackColor = Color.PaleGreen
                        bt_fase.Tag = 1
                        ' Each applied phase marks at most the first button whose id matches.
                        Exit For
                    End If
                Next
            Next
        End If

        'Limpiamos el contador del tlp_multifuncional
        Dim tlp_multifuncional As New GroupBox
        For Each control As Control In Funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If control.Name = "gb_multifuncional" Then
                tlp_multifuncional = CType(control, GroupBox)
                tlp_produccion_equipos.Controls.Remove(tlp_multifuncional)
                tlp_multifuncional.Dispose()
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates the equipment only when the name and type are new, reusing the stored id otherwise,
    ''' and then links it to the selected contract unit and zone. Tag 1 marks the selected button in
    ''' each group.
    ''' </summary>
    Private Sub guardar_nuevo_equipo(sender As Object, e As EventArgs)
        'Instanciamos clase de funciones
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Recuperamos datos del boton
        Dim bt_guardar As New Button
        bt_guardar = CType(sender, Button)

        'Recuperamos el dato del nombre del equipo
        Dim nombre_equipo = ""
        For Each control As Control In Funciones.ObtenerControles(Of TextBox)(bt_guardar.Parent)
            Dim tb_nombre_equipo As New TextBox
            If control.Name = "tb_nuevo_equipo" Then
                nombre_equipo = CType(control, TextBox).Text.Trim
                Exit For
            End If
        Next

        'Recuperamos el id del tipo de equipo
        Dim id_tipo_equipo As Integer = -1
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim bt_tipo_equipo As New Button
            If control.Tag = 1 Then
                bt_tipo_equipo = CType(control, Button)
                id_tipo_equipo = Funciones.id_dato(bt_tipo_equipo.Text)
                Exit For
            End If
        Next

        'Recuperamos el id del tipo de unidad
        Dim id_contrato_unidad As Integer = -1
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim bt_contrato_unidad As New Button
            If control.Tag = 1 Then
                bt_contrato_unidad = CType(control, Button)
                id_contrato_unidad = Funciones.id_dato(bt_contrato_unidad.Text)
                Exit For
            End If
        Next

        'Recuperamos el id de la zona
        Dim id_zona_solvirel As Integer = -1
        ' The zone has no selection check, so with no zone button tagged 1 the link is stored with
        ' id_zona_solvirel = -1.
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_zonas)
            Dim bt_zona_solvirel As New Button
            If control.Tag = 1 Then
                bt_zona_solvirel = CType(control, Button)
                id_zona_solvirel = Funciones.id_dato(bt_zona_solvirel.Text)
                Exit For
            End If
        Next

        'Si el nombre del equipo no tiene caracteres, lo mandamos a la mierda
        If nombre_equipo.Length = 0 Then
            MsgBox("El nombre introducido no es correcto. Proceso Cancelado")
            Exit Sub
        End If

        'Si id_tipo_equipo o id_contrato_unidad es igual a -1, lo mandamos a la mierda
        If id_tipo_equipo = -1 Or id_contrato_unidad = -1 Then
            MsgBox("Selecciona un tipo de equipo, una unidad o ambos. Proceso Cancelado")
            Exit Sub
        End If

        'Recuperamos el id del equipo
        Dim id_equipo As Integer = -1

        'Miramos si el equipo existe o no
        If Funciones.existe_equipo_produccion(nombre_equipo, id_tipo_equipo) = False Then
            'Creamos un datatable vacia
            Dim tabla_insertar_nuevo_equipo_produccion As New DataTable

            'Creamos las columnas a insertar
            tabla_insertar_nuevo_equipo_produccion.Columns.Add("cod_equipo")
            tabla_insertar_nuevo_equipo_produccion.Columns.Add("id_tipo_equipo")
            tabla_insertar_nuevo_equipo_produccion.Columns.Add("id_cliente")
            tabla_insertar_nuevo_equipo_produccion.Columns.Add("e_crear")
            tabla_insertar_nuevo_equipo_produccion.Columns.Add("f_crear")

            'Rellenamos los datos a insertar
            tabla_insertar_nuevo_equipo_produccion.Rows.Add(nombre_equipo, id_tipo_equipo, _id_cliente, _auth_id, Now)
            ' The value returned by insert_tabla is taken as the id of the new equipment row.
            id_equipo = Funciones.insert_tabla(tabla_insertar_nuevo_equipo_produccion, "DodoM_norravex_equipos")
        Else
            ' Backslashes are doubled before quotes so the quotes added next are not escaped
            ' again, so a\'b becomes a\\''b.
            id_equipo = Integer.Parse(Funciones.Consulta_string("SELECT id_equipo FROM DodoM_norravex_equipos WHERE f_eliminar IS NULL AND id_tipo_equipo = " & id_tipo_equipo & " AND cod_equipo = '" & nombre_equipo.Replace("\", "\\").Replace("'", "''") & "';", "id_equipo"))
        End If

        'Miramos si esta la unidad equipo existe
        If Funciones.existe_unidad_equipo_produccion(id_contrato_unidad, id_equipo) = False Then
            'Creamos la tabla a insertar
            Dim tabla_unidad_equipo As New DataTable

            'Generamos las columnas a insertar
            tabla_unidad_equipo.Columns.Add("id_contrato_unidad")
            tabla_unidad_equipo.Columns.Add("id_equipo")
            tabla_unidad_equipo.Columns.Add("id_zona_solvirel")
            tabla_unidad_equipo.Columns.Add("e_crear")
            tabla_unidad_equipo.Columns.Add("f_crear")

            'Rellenamos la tabla
            tabla_unidad_equipo.Rows.Add(id_contrato_unidad, id_equipo, id_zona_solvirel, _auth_id, Now)
            Funciones.insert_tabla(tabla_unidad_equipo, "DodoM_norravex_unidad_equipo")

            MsgBox("El equipo " & nombre_equipo & " se ha creado correctamente")

            'Liberamos el tipo_equipo
            For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
                Dim bt_tipo_equipo As New Button
                If control.Tag = 1 Then
                    bt_tipo_equipo = CType(control, Button)
                    ' There is no Exit For, so every type button tagged 1 is clicked through its
                    ' own handler.
                    bt_tipo_equipo.PerformClick()
                End If
            Next
        Else
            MsgBox("ya existe un equipo llamado " & nombre_equipo & " en la unidad seleccionada. Proceso cancelado")
        End If

    End Sub
    Private Sub anular_equipo(sender As Object, e As EventArgs)
        'Instanciamos clase de funciones
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Recuperamos datos del boton
        Dim bt_equipo As New Button
        bt_equipo = CType(sender, Button)

        'Recuperamos los id_equipo que se quieren parar
        Dim id_unidad_equipo As String = ""
        Dim lista_id_unidad_equipo As New List(Of String)
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_equipos)
            Dim bt_equipos_list As New Button
            If control.Tag = 1 Then
                bt_equipos_list = CType(control, Button)
                ' Several selected buttons can carry the same id_unidad_equipo, and each id enters
                ' the IN list once.
                id_unidad_equipo = ObtenerIdUnidadEquipoBoton(bt_equipos_list)

                'Si no esta en la lista, lo añadimos
                If Not lista_id_unidad_equipo.Contains(id_unidad_equipo) Then lista_id_unidad_equipo.Add(id_unidad_equipo)
            End If
        Next

        'Si no hay ningun id_equipo, mandamos a la mierda
        If lista_id_unidad_equipo.Count = 0 Then
            MsgBox("No ha seleccionado el equipo. Proceso Cancelado")
            Exit Sub
        End If

        'Recuperamos el texto
        Dim text_equipos = ""
        ' No or Cancel on the first dialog goes on to the second. Only Yes there chooses deletion,
        ' and anything else ends without changes.
        If MsgBox("¿Quiere anular el equipo?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' _auth_id is appended without quotes after the column name, so it has to be a numeric
            ' value for the statement to parse.
            text_equipos = "f_anular = Now(), e_anular = "
        ElseIf MsgBox("¿Quiere eliminar el equipo?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            text_equipos = "f_eliminar = Now(), e_eliminar = "
        Else
            Exit Sub
        End If

        'Pasamos a mysql los unidad_equipo
        Dim string_id_unidad_equipo As String = String.Join(", ", lista_id_unidad_equipo)

        'Creamos el update que matará a la dataview de unidad_equipo
        Dim update_unidad_equipo As String = "UPDATE DodoM_norravex_unidad_equipo SET " & text_equipos & _auth_id & " WHERE f_eliminar IS NULL " & vbCrLf &
            "AND id_unidad_equipo IN (" & string_id_unidad_equipo & ");"

        'Creamos el update que matará a la dataview de fases aplicadas
        Dim update_fases_aplicadas As String = "UPDATE DodoM_norravex_fases_aplicadas SET " & text_equipos & _auth_id & " WHERE f_eliminar IS NULL " & vbCrLf &
            "AND id_fase_aplicada IN (SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND id_unidad_equipo IN (" &
            string_id_unidad_equipo & "));"

        'Si el equipo tenia avances la fecha la actualizo. Pueden tener un avance, o un 100% automatico
        Dim update_avance As String = "UPDATE DodoM_norravex_avances_equipos SET " & text_equipos & _auth_id & " WHERE f_eliminar IS NULL " & vbCrLf &
            "AND id_avance_equipo IN (SELECT id_avance_equipo FROM DodoM_norravex_avances_equipos WHERE id_fase_aplicada IN " &
            "(SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas " & vbCrLf &
            "WHERE f_eliminar IS NULL AND id_unidad_equipo IN (" & string_id_unidad_equipo & ")));"

        ' The list is never empty here because an empty selection returns earlier, so every IN
        ' clause has at least one id.
        Dim update_final As String = update_unidad_equipo & update_avance & update_fases_aplicadas

        ' The three statements go to ejecutar_update as one string, in the order unit equipment,
        ' progress, applied phases.
        Funciones.ejecutar_update(update_final)

        'Liberamos la unidad en la que estaba incluida
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim bt_unidad_list As New Button
            If control.Tag = 1 Then
                bt_unidad_list = CType(control, Button)
                bt_unidad_list.PerformClick()
            End If
        Next

        'Mensaje para avisar
        MsgBox("Equipos seleccionados eliminados.")
    End Sub
    ''' <summary>
    ''' Applies or removes the selected phases on the selected equipment, depending on the sender's
    ''' name. With bt_eliminar_fases_equipo only pairs already applied are removed. Otherwise only
    ''' pairs not yet applied are inserted, and the other list is ignored.
    ''' </summary>
    Private Sub guardar_fases_equipo(sender As Object, e As EventArgs)
        'Instanciamos clase de funciones
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Recuperamos datos del boton
        Dim bt_guardar As New Button
        bt_guardar = CType(sender, Button)

        'Recuperamos el tlp_equipos
        Dim tlp_equipos As New TableLayoutPanel
        For Each control As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            ' The equipment layout panel is found by its Tag "BTT", not by its name.
            If control.Tag = "BTT" Then
                tlp_equipos = CType(control, TableLayoutPanel)
                Exit For
            End If
        Next

        'Recuperamos el TAG que tenga la id_unidad_equipo
        Dim lista_id_unidad_equipo As New List(Of String)
        For Each control In Funciones.ObtenerControles(Of Button)(tlp_equipos)
            Dim bt_list As New Button
            bt_list = CType(control, Button)
            If bt_list.Tag = 1 Then
                lista_id_unidad_equipo.Add(ObtenerIdUnidadEquipoBoton(bt_list))
            End If
        Next

        'Recuperamos el tlp_fase_equipo
        Dim tlp_fases_equipos As New TableLayoutPanel
        For Each control As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If control.Name = "tlp_fases" Then
                tlp_fases_equipos = CType(control, TableLayoutPanel)
                Exit For
            End If
        Next

        'Recuperamos el TAG que tenga la id_fase_tipo_equipo
        Dim lista_id_fase_tipo_equipo As New List(Of String)
        For Each control In Funciones.ObtenerControles(Of Button)(tlp_fases_equipos)
            Dim bt_fase_equipo_list As New Button
            bt_fase_equipo_list = CType(control, Button)
            If bt_fase_equipo_list.Tag = 1 Then
                lista_id_fase_tipo_equipo.Add(Funciones.id_dato(bt_fase_equipo_list.Text))
            End If
        Next

        'Creamos las listas
        Dim lista_para_insertar As New List(Of Hashtable)
        Dim lista_para_eliminar As New List(Of Hashtable)
        Dim lista_para_insertar_avances As New List(Of Hashtable)
        Dim lista_control As New List(Of Hashtable)
        Dim totales_fases_actuales As New List(Of Hashtable)

        'Metemos todos los datos en la lista de control
        For i = 0 To lista_id_unidad_equipo.Count - 1
            For j = 0 To lista_id_fase_tipo_equipo.Count - 1
                ' The ids are converted to Integer here, so a non-numeric id throws. Later they
                ' are read back as strings and compared as strings with database values.
                Dim id_unidad_equipo As Integer = lista_id_unidad_equipo(i)
                Dim id_fase_tipo_equipo As Integer = lista_id_fase_tipo_equipo(j)

                'Creamos la Hash Table
                Dim total_actual_fase_equipo As New Hashtable From {
                    {"id_unidad_equipo", id_unidad_equipo},
                    {"id_fase_tipo_equipo", id_fase_tipo_equipo}
                }

                'Insertamos en la listas de control
                lista_control.Add(total_actual_fase_equipo)

            Next
        Next

        'Ahora recuperamos los resultado de la dataview
        Dim dt_totales_actuales_fases_equipos As New DataTable
        dt_totales_actuales_fases_equipos = Funciones.Consulta_datatable("SELECT id_fase_aplicada, id_unidad_equipo, id_fase_tipo_equipo FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL and f_eliminar IS NULL and id_unidad_equipo IN (" & String.Join(",", lista_id_unidad_equipo) & ");")

        'Recorremos dt_totales_actuales_fases_equipos y los enviamos a la lista_total_equipo_oferta
        'Esta lista es de consulta
        Dim lista_para_ofertas_avances As New List(Of String)
        For Each row In dt_totales_actuales_fases_equipos.Rows
            Dim total_actual_fase_equipo As New Hashtable
            total_actual_fase_equipo.Add("id_unidad_equipo", row("id_unidad_equipo"))
            total_actual_fase_equipo.Add("id_fase_tipo_equipo", row("id_fase_tipo_equipo"))
            total_actual_fase_equipo.Add("id_fase_aplicada", row("id_fase_aplicada"))

            totales_fases_actuales.Add(total_actual_fase_equipo)
            lista_para_ofertas_avances.Add(row("id_fase_aplicada"))
        Next

        Dim encontrado = True
        Dim id_unidad_equipo_insert As String = ""
        Dim id_fase_tipo_equipo_insert As String = ""
        'Recorremos la lista_control para saber si lo tienen o no
        'Si lo tiene, sale la linea
        For Each dato_control As Hashtable In lista_control
            ' encontrado is reset for each pair and stays True only when no active row matches,
            ' which sends the pair to insertion.
            encontrado = True

            'Recuperamos los datos de la primera Hash Table
            For Each primer_dato As DictionaryEntry In dato_control
                ' Keys are matched by name because Hashtable enumeration order is not defined.
                If primer_dato.Key = "id_unidad_equipo" Then
                    id_unidad_equipo_insert = primer_dato.Value
                ElseIf primer_dato.Key = "id_fase_tipo_equipo" Then
                    id_fase_tipo_equipo_insert = primer_dato.Value
                End If
            Next

            'Iniciamos las variables con los datos que tienen que contener para generar el borrado
            Dim id_unidad_equipo_delete As String = ""
            Dim id_fase_tipo_equipo_delete As String = ""
            Dim id_fase_aplicada_delete As String = ""

            'Recorremos la lista de controle
            For Each totales_actuales In totales_fases_actuales
                For Each total As DictionaryEntry In totales_actuales
                    If total.Key = "id_unidad_equipo" Then
                        id_unidad_equipo_delete = total.Value
                    ElseIf total.Key = "id_fase_tipo_equipo" Then
                        id_fase_tipo_equipo_delete = total.Value
                    ElseIf total.Key = "id_fase_aplicada" Then
                        id_fase_aplicada_delete = total.Value
                    End If
                Next

                'Si encuentra una igual, reseteamos los datos
                If id_unidad_equipo_insert = id_unidad_equipo_delete And id_fase_tipo_equipo_insert = id_fase_tipo_equipo_delete Then
                    ' A pair that already has an active applied phase goes to removal with that
                    ' row's id_fase_aplicada. Exit For keeps the matching row's values, since the
                    ' delete variables are overwritten on every row.
                    encontrado = False
                    Exit For
                End If
            Next


            'Insertamos los datos para actualizar o insertar.
            If encontrado = True Then
                Dim total_dar_alta As New Hashtable From {
                    {"id_unidad_equipo", id_unidad_equipo_insert},
                    {"id_fase_tipo_equipo", id_fase_tipo_equipo_insert},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }
                lista_para_insertar.Add(total_dar_alta)
            Else
                Dim total_dar_baja As New Hashtable From {
                    {"id_fase_aplicada", id_fase_aplicada_delete},
                    {"e_eliminar", _auth_id},
                    {"f_eliminar", Now}
                }
                lista_para_eliminar.Add(total_dar_baja)
            End If
        Next

        'Si es para eliminar
        If bt_guardar.Name = "bt_eliminar_fases_equipo" Then
            'Enviamos para actualizar la tabla
            If lista_para_eliminar.Count <> 0 Then
                Dim dt_para_eliminar As New DataTable
                Funciones.update_multiple_tabla(lista_para_eliminar, "DodoM_norravex_fases_aplicadas", "id_fase_aplicada", dt_para_eliminar)

                'Mensaje que indica que se han eliminado
                MsgBox("Se han eliminado las fases indicadas a los equipos seleccionados")
            End If
        Else
            'Enviamos para actualizar la tabla
            If lista_para_insertar.Count <> 0 Then Funciones.insert_multiple_tabla(lista_para_insertar, "DodoM_norravex_fases_aplicadas")
            ' After the insert, the active phases are read again so the new id_fase_aplicada
            ' values exist before progress is created. Ids collected earlier are added a second
            ' time, which only repeats values inside the IN list below.
            dt_totales_actuales_fases_equipos = Funciones.Consulta_datatable("SELECT id_fase_aplicada, id_unidad_equipo, id_fase_tipo_equipo FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL and id_unidad_equipo IN (" & String.Join(",", lista_id_unidad_equipo) & ");")

            'Recorremos dt_totales_actuales_fases_equipos y los enviamos a la lista_total_equipo_oferta
            'Esta lista es de consulta
            For Each row In dt_totales_actuales_fases_equipos.Rows
                Dim total_actual_fase_equipo As New Hashtable
                total_actual_fase_equipo.Add("id_unidad_equipo", row("id_unidad_equipo"))
                total_actual_fase_equipo.Add("id_fase_tipo_equipo", row("id_fase_tipo_equipo"))
                total_actual_fase_equipo.Add("id_fase_aplicada", row("id_fase_aplicada"))

                totales_fases_actuales.Add(total_actual_fase_equipo)
                lista_para_ofertas_avances.Add(row("id_fase_aplicada"))
            Next

            'Generamos la consulta con las fases aplicadas para poder generar los avances en cero
            Dim lista_total_avances As New DataTable
            lista_total_avances = Funciones.Consulta_datatable("SELECT id_avance_equipo, id_fase_aplicada FROM DodoM_norravex_avances_equipos WHERE f_eliminar IS NULL and id_fase_aplicada IN (" & String.Join(",", lista_para_ofertas_avances) & ");")

            ' Every active applied phase of the selected equipment that has no active progress row
            ' gets one at zero, not only the phases inserted just now. For example, equipment 7
            ' with phase A at 40, phase B with no progress and new phase C gets zero rows for B
            ' and C.
            For Each row In dt_totales_actuales_fases_equipos.Rows
                Dim encontrado_avance = True
                Dim id_fase_aplicada As String = row("id_fase_aplicada")

                For Each row_avance In lista_total_avances.Rows
                    Dim id_fase_aplicada_avance As String = row_avance("id_fase_aplicada")

                    If id_fase_aplicada = id_fase_aplicada_avance Then
                        encontrado_avance = False
                        Exit For
                    End If
                Next

                'Si no esta encontrado, lo añadimoss al array de insertar
                If encontrado_avance = True Then
                    Dim total_avance_dar_alta As New Hashtable
                    total_avance_dar_alta.Add("f_avance", Now)
                    total_avance_dar_alta.Add("id_fase_aplicada", row("id_fase_aplicada"))
                    total_avance_dar_alta.Add("avance", 0)
                    total_avance_dar_alta.Add("e_crear", _auth_id)
                    total_avance_dar_alta.Add("f_crear", Now)

                    lista_para_insertar_avances.Add(total_avance_dar_alta)
                End If
            Next

            'Enviamos para actualizar la tabla
            If lista_para_insertar_avances.Count <> 0 Then
                ' A phase inserted in this call has no progress yet, so this count is zero only
                ' when nothing was inserted and every applied phase already had progress.
                Funciones.insert_multiple_tabla(lista_para_insertar_avances, "DodoM_norravex_avances_equipos")
                MsgBox("Se han insertado las fases indicadas a los equipos seleccionados")
            Else
                MsgBox("No hay datos para insertar. Proceso cancelado")
            End If

        End If

        'Liberamos la fase aplicada
        For Each control As Control In Funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            ' Runs in both modes, after the result message.
            Dim bt_tipo_equipo_list As New Button
            If control.Tag = 1 Then
                bt_tipo_equipo_list = CType(control, Button)
                bt_tipo_equipo_list.PerformClick()
            End If
        Next

    End Sub

#End Region

End Class
