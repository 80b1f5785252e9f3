' Saves the colada characteristics chosen on this form, and builds the button grids the user picks
' values from. crear_tlp_botones_coladas turns the rows of a query into a three-column grid of
' buttons. llamar_a_crear_tlp_botones_coladas, used as an event handler, puts that grid inside the
' gb_botones_coladas group box and replaces whatever was there. guardar_caracteristicas_coladas
' reads the colada id from a search text box and the selected button in each option group box. It
' then updates the matching rows of gstpr_wm_datos_caracteristicas_coladas_genrales or inserts new
' ones.
Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the DataSet from the history-keeping update. When no existing row was updated, it
    ''' returns an empty DataSet. The result of inserts is reported only through the message box.
    ''' </summary>
    Public Async Function guardar_caracteristicas_coladas() As Threading.Tasks.Task(Of DataSet)
        Dim funciones_locales As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Base hashtable that is cloned for every row to write. Each option loop below adds its
        ' key at most once, thanks to Exit For, and the keys differ from each other, so the Add
        ' calls never meet a duplicate key.
        Dim datos_basicos_a_comprobar As New Hashtable From {{"e_crear", _auth_id}, {"f_crear", Now}}
        Dim tlp_buscar_coladas_filtro_coladas As New TableLayoutPanel
        Dim list_of_id_coladas_actualizados_o_guardados As New List(Of String)

        ' The search panel is found by name. If none matches, the empty placeholder panel is kept
        ' and no colada id is collected.
        For Each tlpx As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_coladas))
            If tlpx.Name = "tlp_buscar_coladas_filtro_coladas" Then
                tlp_buscar_coladas_filtro_coladas = tlpx

                Exit For
            End If
        Next
        Dim tb_colada_buscar As New TextBox
        Dim id_colada_buscar As Integer = -1
        For Each tbx As TextBox In (funciones_locales.ObtenerControles(Of TextBox)(tlp_buscar_coladas_filtro_coladas))
            If tbx.Name = "tb_colada" Then
                tb_colada_buscar = tbx
                ' The text box text is turned into an id by id_dato. The list stores it as a
                ' string, which is the form used to join the SQL IN list and to compare with
                ' id_colada below.
                id_colada_buscar = funciones_locales.id_dato(tb_colada_buscar.Text)
                list_of_id_coladas_actualizados_o_guardados.Add(id_colada_buscar)
                Exit For
            End If
        Next
        Dim tlp_id_tipo_pieza As New TableLayoutPanel
        Dim text_id_tipo_pieza As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_elementos))
            ' Each option group box holds a button panel tagged BTT, the same tag
            ' crear_tlp_botones_coladas sets on its grid. Only the first such panel is used.
            If tlp.Tag = "BTT" Then
                tlp_id_tipo_pieza = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_tipo_pieza))
            ' AccessibleDescription is compared numerically with 1 to find the selected button.
            ' Its Text holds the full value, and id_dato turns that into the id stored under the
            ' key.
            If btx.AccessibleDescription = 1 Then
                text_id_tipo_pieza = btx.Text
                datos_basicos_a_comprobar.Add("id_tipo_pieza", funciones_locales.id_dato(text_id_tipo_pieza))

                Exit For
            End If
        Next


        Dim tlp_id_diametro As New TableLayoutPanel
        Dim text_id_diametro As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_diametros))
            If tlp.Tag = "BTT" Then
                tlp_id_diametro = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_diametro))
            If btx.AccessibleDescription = 1 Then
                text_id_diametro = btx.Text
                datos_basicos_a_comprobar.Add("id_diametro", funciones_locales.id_dato(text_id_diametro))

                Exit For
            End If
        Next

        Dim tlp_id_rating As New TableLayoutPanel
        Dim text_id_rating As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_rating))
            If tlp.Tag = "BTT" Then
                tlp_id_rating = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_rating))
            If btx.AccessibleDescription = 1 Then
                text_id_rating = btx.Text
                datos_basicos_a_comprobar.Add("id_rating", funciones_locales.id_dato(text_id_rating))

                Exit For
            End If
        Next

        Dim tlp_id_reduccion As New TableLayoutPanel
        Dim text_id_reduccion As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_reducciones))
            If tlp.Tag = "BTT" Then
                tlp_id_reduccion = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_reduccion))
            If btx.AccessibleDescription = 1 Then
                text_id_reduccion = btx.Text

                Exit For
            End If
        Next

        Dim tlp_id_schedule As New TableLayoutPanel
        Dim text_id_schedule As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_schedule))
            If tlp.Tag = "BTT" Then
                tlp_id_schedule = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_schedule))
            If btx.AccessibleDescription = 1 Then
                text_id_schedule = btx.Text
                datos_basicos_a_comprobar.Add("id_schedule", funciones_locales.id_dato(text_id_schedule))

                Exit For
            End If
        Next

        Dim tlp_id_material As New TableLayoutPanel
        Dim text_id_material As String = ""
        For Each tlp As TableLayoutPanel In (funciones_locales.ObtenerControles(Of TableLayoutPanel)(gb_material))
            If tlp.Tag = "BTT" Then
                tlp_id_material = tlp

                Exit For
            End If
        Next
        For Each btx As Button In (funciones_locales.ObtenerControles(Of Button)(tlp_id_material))
            If btx.AccessibleDescription = 1 Then
                text_id_material = btx.Text
                datos_basicos_a_comprobar.Add("id_material", funciones_locales.id_dato(text_id_material))

                Exit For
            End If
        Next


        Dim list_of_hashtable_padre_del_datatable_datos_coladas_genericos_seleccionadas As New List(Of Hashtable)
        ' Loads only live rows (f_eliminar IS NULL) for the collected colada ids. Each row becomes
        ' a hashtable keyed by column name.
        list_of_hashtable_padre_del_datatable_datos_coladas_genericos_seleccionadas = funciones_locales.crear_list_of_hashtable_desde_datatable(funciones_locales.Consulta_datatable(
        "SELECT id_datos_caracteristicas_colada, id_colada " +
            vbCrLf + "FROM gstpr_wm_datos_caracteristicas_coladas_genrales WHERE id_colada IN (" + String.Join(",", list_of_id_coladas_actualizados_o_guardados) + ") AND f_eliminar IS NULL"))

        Dim list_of_hashtable_a_guardar As New List(Of Hashtable)
        Dim list_of_hashtable_a_actualizar As New List(Of Hashtable)
        For Each id_colada_global As String In list_of_id_coladas_actualizados_o_guardados
            Dim existe_en_la_bbdd As Boolean = False
            Dim id_existente_en_colada As Integer = -1
            ' The loop does not stop at the first match. If several live rows share a colada, the
            ' id of the last one is the one updated.
            For Each Hashtable_de_coladas_seleccionadas As Hashtable In list_of_hashtable_padre_del_datatable_datos_coladas_genericos_seleccionadas
                If Hashtable_de_coladas_seleccionadas("id_colada") = id_colada_global Then
                    existe_en_la_bbdd = True
                    id_existente_en_colada = Hashtable_de_coladas_seleccionadas("id_datos_caracteristicas_colada")
                End If
            Next
            If existe_en_la_bbdd Then
                Dim hashtable_datos_a_actualizar_en_la_tabla_de_datos_genericos_de_coladas As New Hashtable
                ' Clone makes a shallow copy of the base hashtable. Adding the per-colada id keys
                ' to the copy leaves the shared base unchanged for the next iteration.
                hashtable_datos_a_actualizar_en_la_tabla_de_datos_genericos_de_coladas = datos_basicos_a_comprobar.Clone
                hashtable_datos_a_actualizar_en_la_tabla_de_datos_genericos_de_coladas.Add("id_datos_caracteristicas_colada", id_existente_en_colada)
                hashtable_datos_a_actualizar_en_la_tabla_de_datos_genericos_de_coladas.Add("id_colada", id_colada_global)
                list_of_hashtable_a_actualizar.Add(hashtable_datos_a_actualizar_en_la_tabla_de_datos_genericos_de_coladas)
            Else
                Dim hashtable_datos_a_insertar_en_la_tabla_de_datos_genericos_de_coladas As New Hashtable
                hashtable_datos_a_insertar_en_la_tabla_de_datos_genericos_de_coladas = datos_basicos_a_comprobar.Clone
                hashtable_datos_a_insertar_en_la_tabla_de_datos_genericos_de_coladas.Add("id_colada", id_colada_global)
                list_of_hashtable_a_guardar.Add(hashtable_datos_a_insertar_en_la_tabla_de_datos_genericos_de_coladas)
            End If
        Next

        ' Counts successful writes, giving 0, 1 or 2. Example: with only updates and rows in both
        ' result tables, the count is 1 and the success message shows. With updates and inserts
        ' both attempted but only the insert returning rows, the count is also 1.
        Dim flag_de_update_ok As Integer = 0
        Dim resultado_de_update_de_datos_genericos_de_coladas As New DataSet
        If list_of_hashtable_a_actualizar.Count > 0 Then
            resultado_de_update_de_datos_genericos_de_coladas = Await funciones_locales.update_manteniendo_historico(list_of_hashtable_a_actualizar, "gstpr_wm_datos_caracteristicas_coladas_genrales", "id_datos_caracteristicas_colada", "guardar_configuracion_uniones")

            ' The update counts as successful only when both the first and the second table of the
            ' returned DataSet contain rows.
            If resultado_de_update_de_datos_genericos_de_coladas.Tables(0).Rows.Count > 0 And resultado_de_update_de_datos_genericos_de_coladas.Tables(1).Rows.Count > 0 Then
                flag_de_update_ok += 1
            End If
        End If


        Dim datatable_con_los_nuevos_datos As New DataTable
        Dim datatable_resultado As New DataTable
        If list_of_hashtable_a_guardar.Count > 0 Then
            ' Inserts the new rows. datatable_con_los_nuevos_datos is passed in empty, and success
            ' is judged only by the returned table having rows.
            datatable_resultado = Await funciones_locales.returning_update_multiple(list_of_hashtable_a_guardar, "gstpr_wm_datos_caracteristicas_coladas_genrales", "id_datos_caracteristicas_colada", datatable_con_los_nuevos_datos, "guardar_configuracion_uniones")
            If datatable_resultado.Rows.Count > 0 Then
                flag_de_update_ok += 1
            End If
        End If

        Select Case flag_de_update_ok
            Case 1, 2
                MsgBox("Proceso realizado")
            Case Else
                MsgBox("No se ha podido concluir el proceso.")
        End Select

        Return resultado_de_update_de_datos_genericos_de_coladas
    End Function


    ''' <summary>
    ''' Rebuilds the colada button grid in response to a Button or ListBox event, using the SQL
    ''' carried by the sender.
    ''' </summary>
    Private Async Sub llamar_a_crear_tlp_botones_coladas(sender As Object, e As EventArgs)
        Dim funciones_locales As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_creadoras_de_controles_locales As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim TLP_BOT_COLADAS As New TableLayoutPanel
        Dim gb_botones_coladas As New System.Windows.Forms.GroupBox
        For Each groupbox In funciones_locales.ObtenerControles(Of GroupBox)(gb_coladas)
            If groupbox.Name = "gb_botones_coladas" Then
                gb_botones_coladas = groupbox

                ' The existing controls in the group box are cleared and released before the new
                ' grid is added, so repeated events do not stack grids.
                Funciones.LimpiarYLiberarControles(gb_botones_coladas)

                Exit For
            End If
        Next

        Dim consulta_de_los_datos As String = ""
        Dim boton_llamador As New Button
        Dim lbox_llamador As New ListBox

        ' The SQL to run comes from the sender's AccessibleName. A sender of any other type leaves
        ' the query empty.
        If TypeOf sender Is Button Then
            boton_llamador = CType(sender, Button)
            consulta_de_los_datos = boton_llamador.AccessibleName
        ElseIf TypeOf sender Is ListBox Then
            lbox_llamador = CType(sender, ListBox)
            consulta_de_los_datos = lbox_llamador.AccessibleName
        End If


        TLP_BOT_COLADAS = Await crear_tlp_botones_coladas(consulta_de_los_datos)
        ' If no gb_botones_coladas was found, the grid goes into the unattached placeholder group
        ' box and is never shown.
        gb_botones_coladas.Controls.Add(TLP_BOT_COLADAS)

    End Sub

    ''' <summary>
    ''' Runs the query as a list of strings and lays out one button per value.
    ''' </summary>
    Public Async Function crear_tlp_botones_coladas(consulta As String) As Threading.Tasks.Task(Of TableLayoutPanel)
        Dim funciones_locales As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_creadoras_de_controles_locales As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim list_of_datos As New List(Of String)
        list_of_datos = funciones_locales.consulta_lista_string(consulta)
        Dim TLP_DATOS_DIN_COLADAS As New TableLayoutPanel

        Dim numero_de_filas As Integer = list_of_datos.Count
        ' The row count is forced to at least 1, so an empty result still yields a panel with
        ' rows.
        If numero_de_filas = 0 Then numero_de_filas = 1
        Dim numero_de_columnas As Integer = 3
        ' The row count passed to crear_tlp is the ceiling of items / 3, plus one extra row.
        ' Example: 7 items gives 7 Mod 3 = 1, so 7 \ 3 + 1 = 3, plus 1 = 4 rows. 6 items give 2 +
        ' 1 = 3 rows. 0 items are counted as 1 and give 2 rows.
        TLP_DATOS_DIN_COLADAS = funciones_creadoras_de_controles_locales.crear_tlp(numero_de_columnas, CInt(IIf(numero_de_filas Mod numero_de_columnas <> 0, (numero_de_filas \ numero_de_columnas) + 1, (numero_de_filas \ numero_de_columnas)) + 1), "tlp_botones_coladas", 1)
        TLP_DATOS_DIN_COLADAS.Tag = "BTT"
        TLP_DATOS_DIN_COLADAS.RowStyles.Clear()

        For i As Integer = 0 To TLP_DATOS_DIN_COLADAS.RowCount - 1
            ' Height / RowCount is a floating division, rounded to Integer on assignment, and no
            ' row is shorter than 35 pixels. Example: a height of 300 with 4 rows gives 75. A
            ' height of 100 with 4 rows gives 25, which is raised to 35.
            Dim altura As Integer = TLP_DATOS_DIN_COLADAS.Height / TLP_DATOS_DIN_COLADAS.RowCount
            If altura < 35 Then altura = 35
            TLP_DATOS_DIN_COLADAS.RowStyles.Add(New RowStyle(SizeType.Absolute, altura))
        Next

        Dim fila_cont As Integer = 0
        Dim columna_cont As Integer = 0

        For Each dato As String In list_of_datos
            Dim boton_dato As New Button

            boton_dato = funciones_locales.crear_cuadro_herramienta(5, dato, dato, 0, 1)
            boton_dato.Dock = DockStyle.Fill
            ' Clicking a button hands it to llamar_a_escojer_dato_elemento.
            AddHandler boton_dato.Click, AddressOf llamar_a_escojer_dato_elemento
            Dim toolTip1 As New ToolTip()
            toolTip1.SetToolTip(boton_dato, dato)
            ' The tooltip is disposed together with its button, so clearing the group box also
            ' frees the tooltips.
            AddHandler boton_dato.Disposed, Sub(s As Object, ev As EventArgs) toolTip1.Dispose()
            TLP_DATOS_DIN_COLADAS.Controls.Add(boton_dato, columna_cont, fila_cont)
            ' Cells fill left to right, and placement wraps to the next row after the last column.
            If columna_cont >= TLP_DATOS_DIN_COLADAS.ColumnCount - 1 Then
                columna_cont = 0
                fila_cont += 1
            Else
                columna_cont += 1
            End If

            Dim imagen_para_mostrar_el_dato_activo_name As String = ""
            ' Builds the image caption from every space-separated word except the first, each word
            ' preceded by a space. Example: "A B C" gives " B C". A one-word value gives an empty
            ' caption.
            For parte_del_nombre_del_dato As Integer = 1 To ((boton_dato.Text.Split(" ")).Count - 1)
                imagen_para_mostrar_el_dato_activo_name = imagen_para_mostrar_el_dato_activo_name + " " + boton_dato.Text.Split(" ")(parte_del_nombre_del_dato)
            Next
            Dim bmp As Bitmap = funciones_locales.convertir_texto_imagen(imagen_para_mostrar_el_dato_activo_name, 0, 12)
            boton_dato.BackgroundImage = bmp
            boton_dato.BackgroundImageLayout = ImageLayout.Center
            boton_dato.TextImageRelation = TextImageRelation.ImageAboveText
            ' The transparent colour and the 1-point font hide the Text, so only the rendered
            ' image is visible. Text still holds the full value, which
            ' guardar_caracteristicas_coladas reads from a selected button.
            boton_dato.ForeColor = Color.Transparent
            boton_dato.TextAlign = ContentAlignment.BottomRight
            boton_dato.Font = New Font("arial", 1, FontStyle.Regular)
        Next

        Return TLP_DATOS_DIN_COLADAS
    End Function


End Class
