' Builds cascading button panels on the form. Clicking a drawing (isométrico) button fills
' gb_tramos with its spool buttons. Clicking a drawing or spool button fills gb_uniones with joint
' buttons, filtered by the union types and work zones selected in gb_tipos_union and
' gb_taller_campo, and fills gb_avances_union with a progress panel. Clicking a joint button fills
' gb_union_seleccionada with a grid of that joint's tests. Each handler first removes the first
' TableLayoutPanel in its group box, then adds a new one built by Funciones or
' Funciones_crear_tlp. Later steps locate panels by their Tag ("MAS", "BTT") and by the Name
' "tlp_tramos".
Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Click handler for a drawing button. sender must be a Button whose text f.id_dato turns into
    ''' an integer drawing id; Integer.Parse throws if it cannot. It rebuilds the spool panel,
    ''' titles the group box with the drawing code, and wires the "MAS" panel's buttons to
    ''' abrir_gestion_tramos.
    ''' </summary>
    Public Sub crear_tlp_tramos(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim f_crear As Funciones_crear_tlp = New Funciones_crear_tlp(asunto_, _auth_id, id_cliente_)

        Dim texto_consulta As String
        Dim texto_primary_key As String
        Dim bt As Button = New Button()
        bt = sender

        Dim tlp_mas_tramos As TableLayoutPanel = New TableLayoutPanel

        ' Only the first TableLayoutPanel found is removed and disposed (Exit For), so the box
        ' holds one generated panel at a time. The loop variable tlp_mas_tramos is reassigned
        ' further down.
        For Each tlp_mas_tramos In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_tramos)
            gb_tramos.Controls.Remove(tlp_mas_tramos)
            tlp_mas_tramos.Dispose()
            Exit For
        Next

        Dim tlp_tramos As TableLayoutPanel = New TableLayoutPanel
        Dim id_isometrico As Integer = -1

        id_isometrico = Integer.Parse(f.id_dato(bt.Text))

        Dim tlp_end As TableLayoutPanel = New TableLayoutPanel

        texto_consulta = f.texto_consulta_tramo(id_isometrico)
        texto_primary_key = f.texto_consulta_tramo(id_isometrico)

        ' "Click" sends a spool button's click to crear_tlp_uniones, which opens that spool's
        ' joints. "Click1" maps to pintar_color_botones_uniones_desde_tipos_union.
        Dim handlers As New Dictionary(Of String, [Delegate]) From {
            {"Click", New EventHandler(AddressOf crear_tlp_uniones)},
            {"Click1", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union)}
        }
        Dim sin_botones_acciones_filtar_por_1_columna As String = "1,3,4"
        ' The name "tlp_tramos" given here must match the parent name that crear_tlp_uniones
        ' compares against to tell spool buttons from drawing buttons.
        tlp_tramos = f_crear.generar_tlp_completo_sin_acciones_gpt(sin_botones_acciones_filtar_por_1_columna, 35, 11, 1, texto_consulta, 2, "tlp_tramos", 30, 12, texto_primary_key, handlers)
        gb_tramos.Controls.Add(tlp_tramos)

        Dim tb As TextBox = New TextBox()

        ' The key query and the handler dictionary are stored on the panel's filter TextBox
        ' (AccessibleName and Tag) before it is registered with filtrar_botones2 and given the
        ' Enter-key handler. The filter callbacks can then reach both from the control alone.
        tb = f.buscar_tb_en_tlp(tlp_tramos)

        tb.AccessibleName = texto_primary_key
        tb.Tag = handlers

        RegistrarTextBox(tb, AddressOf f_crear.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed

        Dim cod_isometrico As String = ""

        ' id_isometrico is an Integer, so only a number is concatenated into this query.
        cod_isometrico = f.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")

        gb_tramos.Text = "Spool del isométrico " & cod_isometrico


        ' Looks for the panel tagged "MAS". If none carries that tag, tlp_mas_tramos keeps its
        ' earlier value.
        For Each tlp As Control In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_tramos)
            If tlp.Tag = "MAS" Then
                tlp_mas_tramos = tlp
                Exit For
            End If
        Next

        For Each bts As Button In f.ObtenerControles(Of Button)(tlp_mas_tramos)
            Dim bt_mas As Button = New Button()
            bt_mas = bts
            AddHandler bt_mas.Click, AddressOf abrir_gestion_tramos
        Next


    End Sub

    ''' <summary>
    ''' Click handler for either a drawing button or a spool button created in tlp_tramos. It reads
    ''' the selected filters, rebuilds the joint panel for that drawing or spool, and rebuilds the
    ''' progress panel in gb_avances_union.
    ''' </summary>
    Public Sub crear_tlp_uniones(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim f_crear As Funciones_crear_tlp = New Funciones_crear_tlp(asunto_, _auth_id, id_cliente_)
        Dim bt As Button = New Button()
        bt = sender

        Dim texto_consulta As String
        Dim texto_primary_key As String
        Dim tlp_mas_uniones As TableLayoutPanel = New TableLayoutPanel

        For Each tlp_mas_uniones In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_uniones)
            gb_uniones.Controls.Remove(tlp_mas_uniones)
            tlp_mas_uniones.Dispose()
            Exit For
        Next

        Dim tlp_tramos As TableLayoutPanel = New TableLayoutPanel
        Dim id_isometrico As Integer = -1

        ' A spool button (in tlp_tramos) carries a section id; any other button a drawing id.
        If bt.Parent.Name <> "tlp_tramos" Then id_isometrico = Integer.Parse(f.id_dato(bt.Text))


        Dim tlp_union As TableLayoutPanel = New TableLayoutPanel
        Dim id_tramo As Integer = -1
        ' The section id is read only when no drawing id was. When both are -1 nothing is built.
        If id_isometrico = -1 Then
            id_tramo = Integer.Parse(f.id_dato(bt.Text))
        End If
        If id_isometrico = -1 And id_tramo = -1 Then
            Exit Sub
        Else
            Dim tipos_de_union As List(Of String) = New List(Of String)
            Dim zona_trabajo As List(Of String) = New List(Of String)

            ' Counts as selected each button in the "BTT" panel of gb_tipos_union whose
            ' AccessibleDescription equals 1. Each id goes through Long.Parse, so only numeric
            ' text reaches the SQL IN list, and a non-numeric id throws. Example: buttons with ids
            ' 3 and 7 selected give "3,7".
            For Each tlp As Control In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_tipos_union)
                If tlp.Tag = "BTT" Then
                    tlp_mas_uniones = tlp
                    Exit For
                End If
            Next

            For Each bts As Control In f.ObtenerControles(Of Button)(tlp_mas_uniones)
                Dim bt_mas As Button = New Button()
                If bts.AccessibleDescription = 1 Then
                    bt_mas = bts

                    tipos_de_union.Add(Long.Parse(f.id_dato(bt_mas.Text)).ToString())


                End If
            Next


            ' Same selection rule for the work zones in gb_taller_campo. tlp_mas_uniones is reused
            ' to hold the "BTT" panel found there.
            For Each tlp As Control In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_taller_campo)
                If tlp.Tag = "BTT" Then
                    tlp_mas_uniones = tlp
                    Exit For
                End If
            Next
            For Each bts As Control In f.ObtenerControles(Of Button)(tlp_mas_uniones)
                Dim bt_mas As Button = New Button()
                If bts.AccessibleDescription = 1 Then
                    bt_mas = bts

                    zona_trabajo.Add(Long.Parse(f.id_dato(bt_mas.Text)).ToString())

                End If
            Next

            Dim cod_isometrico As String = ""
            Dim where_isometrico_tramo As String = ""
            Dim where_isometrico As String = ""
            Dim where_tramo As String = ""

            ' Only one of the two ids is set, because id_tramo is read only when id_isometrico
            ' stayed -1. Note that where_tramo holds the drawing condition and where_isometrico
            ' holds the spool condition. Example: a spool click with id 42 gives
            ' where_isometrico_tramo = " u.id_tramo = 42".
            If id_isometrico <> -1 Then
                where_tramo = " u.id_isometrico = " & id_isometrico

                cod_isometrico = f.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
                gb_uniones.Text = "Uniones del isométrico " & cod_isometrico

            End If
            If id_tramo <> -1 Then
                where_isometrico = " u.id_tramo = " & id_tramo
                cod_isometrico = f.Consulta_string("SELECT s.cod_tramo FROM gstpr_wm_tramos as s WHERE id_tramo = " & id_tramo, "cod_tramo")
                gb_uniones.Text = "Uniones del Spool " & cod_isometrico
            End If

            If where_tramo <> "" And where_isometrico <> "" Then
                where_isometrico_tramo = where_tramo & " AND " & where_isometrico
            Else
                where_isometrico_tramo = where_tramo & where_isometrico
            End If


            Dim join_tipos_union As String = ""
            Dim join_zonas_trabajo As String = ""

            ' Each non-empty filter list adds its own INNER JOIN to the general joint
            ' characteristics, with a separate alias (car, car1) and skipping rows whose
            ' f_eliminar is set. An empty list adds no join, so that filter is off. Example: one
            ' selected zone with id 2 gives "car1.zona_trabajo IN (2)".
            If tipos_de_union.Count > 0 Then
                Dim IN_t As String = String.Join(",", tipos_de_union)
                join_tipos_union = " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales as car on car.id_union=u.id_union AND car.f_eliminar IS NULL AND car.tipo_union IN (" & IN_t & ")"
            End If
            If zona_trabajo.Count > 0 Then
                Dim IN_zt As String = String.Join(",", zona_trabajo)
                join_zonas_trabajo = " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales as car1 on car1.id_union=u.id_union AND car1.f_eliminar IS NULL AND car1.zona_trabajo IN (" & IN_zt & ")"

            End If


            Dim tlp_uniones_all As TableLayoutPanel = New TableLayoutPanel


            ' The last argument selects the variant: 0 for the listing query and 1 for the key
            ' query. Both go to the generator and onto the filter TextBox.
            texto_consulta = f.texto_consulta_union(join_tipos_union, join_zonas_trabajo, where_isometrico_tramo, 0)
            texto_primary_key = f.texto_consulta_union(join_tipos_union, join_zonas_trabajo, where_isometrico_tramo, 1)


            ' Each joint button's click opens that joint's test data in gb_union_seleccionada.
            Dim handlers As New Dictionary(Of String, [Delegate]) From {{"Click", New EventHandler(AddressOf ejecutar_mostrar_datos_union)}}

            Dim sin_botones_acciones_filtar_por_1_columna As String = "1,3,4"

            tlp_uniones_all = f_crear.generar_tlp_completo_sin_acciones_gpt(sin_botones_acciones_filtar_por_1_columna, 35, 11, 1, texto_consulta, 4, "tlp_uniones", 40, 16, texto_primary_key, handlers)
            gb_uniones.Controls.Add(tlp_uniones_all)

            Dim tb As TextBox = New TextBox()

            tb = f.buscar_tb_en_tlp(tlp_uniones_all)

            tb.AccessibleName = texto_primary_key
            tb.Tag = handlers

            RegistrarTextBox(tb, AddressOf f_crear.filtrar_botones2)
            AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed


            For Each tlp As Control In f.ObtenerControles(Of TableLayoutPanel)(Me.gb_uniones)
                If tlp.Tag = "MAS" Then
                    tlp_mas_uniones = tlp
                    Exit For
                End If
            Next

            ' Every Button inside the "MAS" panel of gb_uniones gets abrir_gestion_uniones added
            ' to its Click event.
            For Each bts As Button In f.ObtenerControles(Of Button)(tlp_mas_uniones)
                Dim bt_mas As Button = New Button()
                bt_mas = bts
                AddHandler bt_mas.Click, AddressOf abrir_gestion_uniones
            Next
            ' Ids from the "id" column of the listing query go to crear_tlp_avances_union together
            ' with id_isometrico, which is -1 when the click came from a spool button.
            Dim tlp_end As TableLayoutPanel = New TableLayoutPanel
            Dim lista_id_union As List(Of String) = New List(Of String)
            lista_id_union = f.consulta_lista_string_campo_definido(texto_consulta, "id")
            tlp_end = f.crear_tlp_avances_union(id_isometrico, gb_avances_union, lista_id_union)
            gb_avances_union.Controls.Add(tlp_end)

            gb_avances_union.Text = "Uniones del isométrico " & cod_isometrico
        End If

    End Sub


    ''' <summary>
    ''' Click handler for a joint button. f.id_dato reads the joint id from the caption. The first
    ''' panel in gb_union_seleccionada is replaced with the test grid, and the group box is titled
    ''' with the full button caption.
    ''' </summary>
    Public Sub ejecutar_mostrar_datos_union(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim bt As Button = New Button()
        bt = sender
        Dim codigo_union As String = f.id_dato(bt.Text)

        For Each tlp As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb_union_seleccionada)
            Dim tlp_b As TableLayoutPanel = New TableLayoutPanel()
            tlp_b = tlp
            gb_union_seleccionada.Controls.Remove(tlp_b)
            tlp_b.Dispose()
            Exit For
        Next

        Dim tlp_datos_ensayos_union As TableLayoutPanel = New TableLayoutPanel()
        tlp_datos_ensayos_union = crear_tlp_datos_uniones(codigo_union)

        gb_union_seleccionada.Controls.Add(tlp_datos_ensayos_union)
        gb_union_seleccionada.Text = "Información Union " & bt.Text


    End Sub

    Public Function crear_tlp_datos_uniones(id_union As String) As TableLayoutPanel
        Dim f As Funciones = New Funciones(asunto_, _auth_id, id_cliente_)


        Dim tlp_result As TableLayoutPanel = New TableLayoutPanel()
        tlp_result = f.crear_tlp(1, 1, "tlp_datos_union", 0)
        Dim dt As DataTable = New DataTable()

        Dim id_union_num As Long = Long.Parse(id_union)

        ' Lists every test in gstpr_wm_end, left-joined to the requirement for this joint. Estado
        ' is empty with no requirement. It is 'Liberado' when liberado=1, 'Marcado' when the link
        ' has neither remittance nor report, 'Remesa' when it has a remittance but no report, and
        ' 'rechazado' otherwise. Rechazos is the number of active links minus one, shown only
        ' above one: 3 links give 2. orden is padded to two digits, so 2 sorts as "02" before
        ' "10".
        dt = f.Consulta_datatable("SET @id_union =" & id_union_num.ToString() & ";
SELECT DISTINCT
e.cod_end as Ensayo
, LPAD(e.orden, 2, '0') as orden
-- , IF(r.id_end IN (SELECT id_end FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union = @id_union), IF(r.liberado=1, 'Liberado', IF(ISNULL(ri.id_end_remesa), 'Marcado', IF(ISNULL(ri.id_end_informe), 'Remesa', 'Rechazado'))), '') as Estado
, IF(ISNULL(r.id_end_requerido), '', IF(r.liberado=1, 'Liberado', IF(ISNULL(ri.id_end_informe) and ISNULL(ri.id_end_remesa), 'Marcado', IF(ISNULL(ri.id_end_informe), 'Remesa', 'rechazado')))) as Estado
, r.id_end_requerido
, IF(a.cuenta>1, a.cuenta - 1,'') AS Rechazos
-- , IF(ISNULL(ri.id_end_remesa) AND NOT ISNULL(r.id_end_requerido), 'Marcado','')  as Marcado
, ri.id_end_remesa
, m.cod_end_remesa as Remesa
, ri.id_end_informe
, i.cod_end_informe AS Informe
FROM gstpr_wm_end as e 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_end=e.id_end AND r.id_union=@id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido)
LEFT JOIN gstpr_wm_end_remesas as m on m.id_end_remesa=ri.id_end_remesa and m.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar IS NULL
LEFT JOIN (SELECT z.id_end_requerido, COUNT(z.id_end_requerido) as cuenta FROM gstpr_wm_end_requeridos_r_i as z 
WHERE z.f_eliminar IS NULL AND z.id_end_requerido IN (SELECT id_end_requerido FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union = @id_union) GROUP BY z.id_end_requerido) as a on a.id_end_requerido=r.id_end_requerido
LEFT JOIN gstpr_wm_datos_estados_union as s on s.id_union=r.id_union and s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_estados_ensayos as st on st.id_estado_ensayo=s.id_estado_ensayo
ORDER BY orden ASC")
        Dim dtg As DataGridView = New DataGridView()
        ' The grid is placed in the single cell (0, 0) of the result panel.
        dtg = f.crear_datagridview(dt, "dtg_datos_union", 18, "1")
        dtg.RowHeadersVisible = False
        tlp_result.Controls.Add(dtg, 0, 0)

        Return tlp_result
    End Function

    ''' <summary>
    ''' Removes the first panel from gb_porcentaje_end and adds the one built by
    ''' crear_tlp_porcentaje_end, which takes no arguments.
    ''' </summary>
    Public Sub ejecutar_resumen_porcentaje_end(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim bt As Button = New Button()
        bt = sender

        Dim codigo_union As String = f.id_dato(bt.Text)

        For Each tlp As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb_porcentaje_end)
            Dim tlp_b As TableLayoutPanel = New TableLayoutPanel()
            tlp_b = tlp
            gb_porcentaje_end.Controls.Remove(tlp_b)
            Exit For
        Next
        Dim tlp_datos_porcentaje_ends As TableLayoutPanel = New TableLayoutPanel()
        tlp_datos_porcentaje_ends = crear_tlp_porcentaje_end()
        gb_porcentaje_end.Controls.Add(tlp_datos_porcentaje_ends)


    End Sub



End Class
