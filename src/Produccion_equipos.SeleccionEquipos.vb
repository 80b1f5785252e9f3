' Builds the equipment-selection screens of the production form by filtering and rebuilding button
' panels. Each selection is kept on the buttons themselves: Tag 1 with a PaleGreen background
' means selected, Tag 0 with the system colour means not. The selected contract-unit and
' equipment-type buttons are read back into id lists that drive the queries for the phase panel,
' the equipment panel and the progress grid. Each refresh removes the old controls from its group
' box before adding the newly built ones, so repeated clicks replace the content rather than
' stacking it.
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports OpenPop.Pop3.Exceptions

Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    ' Cache solo de presentación para no hacer recreations/queries de UI por fila
    ' durante refrescos de avance.

    Private Sub seleccionar_tipo_equipo(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        ' Clears the phase group box first so the new phase panel is not added beside the one from
        ' the previous selection.
        For Each control In funciones.ObtenerControles(Of Button)(gb_fases)
            Dim button As New Button()
            button = CType(control, Button)
            gb_fases.Controls.Remove(button)
        Next
        For Each control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            Dim tlp As New TableLayoutPanel()
            tlp = CType(control, TableLayoutPanel)
            gb_fases.Controls.Remove(tlp)
            tlp.Dispose()
        Next

        Dim seleccionados As New List(Of String)
        ' Collects the ids of the selected equipment types; only digit-only ids pass, so every
        ' value joined into the IN list below is a plain number.
        For Each control In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim button As New Button()
            button = CType(control, Button)
            If button.Tag = 1 Then
                Dim id_tipo As String = funciones.id_dato(button.Text)
                If es_id_numerico(id_tipo) Then
                    seleccionados.Add(id_tipo.Trim())
                End If
            End If
        Next

        If seleccionados.Count > 0 Then

            ' Joins the ids for the IN clause, e.g. selections 4 and 9 give "4,9".
            Dim ids_tipos_equipos As String = String.Join(",", seleccionados)
            Dim sql_fases As String = "SELECT fe.id_fase_tipo_equipo as id, CONCAT('[',fe.orden, '] (',fe.id_fase_tipo_equipo, ') ', f.cod_fase, ' [',fe.peso * 100, ' %]') as cod FROM  DodoM_norravex_fases_tipo_equipo as fe
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
WHERE fe.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND fe.id_tipo_equipo IN (" & ids_tipos_equipos & ") ORDER BY fe.orden ASC;"
            funciones.Consulta_datatable(sql_fases)

            Dim tlp_btt_fases As New TableLayoutPanel()
            ' The same query text is passed to the panel builder, which produces the phase buttons
            ' in the query's orden sequence.
            tlp_btt_fases = crear_tlp.generar_tlp_completo_sin_acciones("1", 35, 11, 1, sql_fases, 1, "tlp_fases", 50, 12, sql_fases)

            Dim tlp_btt As New TableLayoutPanel()
            For Each tlp In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_btt_fases)
                If tlp.Tag = "BTT" Then
                    tlp_btt = tlp
                End If
            Next

            gb_fases.Controls.Add(tlp_btt_fases)

            Dim toolTip As New ToolTip()
            ' Gives each phase button a tooltip carrying its own text, so the full label can be
            ' read on hover.
            For Each Boton In funciones.ObtenerControles(Of Button)(gb_fases)
                Dim button As New Button()
                button = CType(Boton, Button)
                toolTip.SetToolTip(button, button.Text)
            Next
        End If
    End Sub

    Private Sub seleccionar_equipos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim boton As New Button()
        boton = CType(sender, Button)

        Dim sql_zonas = ""
        ' A button two levels below gb_zonas adds a zone filter taken from its Name. A Name such
        ' as "3, 7" becomes " AND e.id_zona_solvirel IN (3, 7) ". Any other sender resets every
        ' zone button to unselected, so the equipment list is left without a zone filter.
        If boton.Parent.Parent.Name = "gb_zonas" Then
            ' Only a comma-separated list of integers is accepted as the filter; any other Name
            ' leaves sql_zonas empty.
            If boton.Name IsNot Nothing AndAlso Regex.IsMatch(boton.Name, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
                sql_zonas = " AND e.id_zona_solvirel IN (" & boton.Name & ") "
            End If
        Else
            For Each bt In funciones.ObtenerControles(Of Button)(gb_zonas)
                Dim btn As New Button()
                btn = CType(bt, Button)
                btn.Tag = 0
                btn.BackColor = SystemColors.Control
            Next
        End If

        ' Removes the previous equipment buttons and panels before the rebuild, disposing the
        ' panels.
        For Each control In funciones.ObtenerControles(Of Button)(gb_equipos)
            Dim button As New Button()
            button = CType(control, Button)
            gb_equipos.Controls.Remove(button)
        Next

        For Each control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            Dim tlp As New TableLayoutPanel()
            tlp = CType(control, TableLayoutPanel)
            gb_equipos.Controls.Remove(tlp)
            tlp.Dispose()
        Next

        Dim seleccionados_ct As New List(Of String)
        For Each control In funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim button As New Button()
            button = CType(control, Button)
            If button.Tag = 1 Then
                Dim id_ct As String = funciones.id_dato(button.Text)
                If es_id_numerico(id_ct) Then
                    seleccionados_ct.Add(id_ct.Trim())
                End If
            End If
        Next

        Dim seleccionados_te As New List(Of String)
        For Each control In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim button As New Button()
            button = CType(control, Button)
            If button.Tag = 1 Then
                Dim id_te As String = funciones.id_dato(button.Text)
                If es_id_numerico(id_te) Then
                    seleccionados_te.Add(id_te.Trim())
                End If
            End If
        Next

        ' Both a contract unit and an equipment type must be selected; otherwise gb_equipos is
        ' simply left empty after the clearing above.
        If seleccionados_ct.Count > 0 And seleccionados_te.Count > 0 Then
            ' Invalidar caché (se reconstruirá más abajo)
            _equiposPanelCache = Nothing

            Dim sql_ids_contraro_unidad = String.Join(",", seleccionados_ct)
            Dim sql_ids_tipo_equipo As String = String.Join(",", seleccionados_te)

            Dim sql_equipos = "SELECT e.id_unidad_equipo as id, re.cod_equipo as cod, re.id_tipo_equipo , if(NOT ISNULL(e.f_anular), 'ANULADO', '') as anulado FROM DodoM_norravex_unidad_equipo as e 
LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
WHERE e.f_eliminar IS NULL AND e.id_contrato_unidad IN (" & sql_ids_contraro_unidad & ") AND re.id_tipo_equipo IN (" & sql_ids_tipo_equipo & ") " & sql_zonas
            funciones.Consulta_datatable(sql_equipos)

            Dim tlp_btt_equipos As New TableLayoutPanel()
            ' Builds the equipment button panel from the query; its inner panel tagged "BTT" holds
            ' the equipment buttons.
            tlp_btt_equipos = crear_tlp.generar_tlp_completo_sin_acciones("1", 35, 11, 1, sql_equipos, 1, "tlp_equipo", 30, 12, sql_equipos)

            Dim tlp_btt As New TableLayoutPanel()
            For Each tlp In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_btt_equipos)
                If tlp.Tag = "BTT" Then
                    tlp_btt = tlp
                End If
            Next

            ' Each equipment button gets two Click handlers, and they run in the order added:
            ' equipo_modo_configurar first, then contar_equipos_Click.
            For Each boton_A In funciones.ObtenerControles(Of Button)(tlp_btt)
                Dim boton_B As New Button()
                boton_B = CType(boton_A, Button)
                AddHandler boton_B.Click, AddressOf equipo_modo_configurar
                AddHandler boton_B.Click, AddressOf contar_equipos_Click
            Next

            ' Precarga la caché una vez construido el panel de equipos
            InicializarCacheEquiposPanel(tlp_btt)

            gb_equipos.Controls.Add(tlp_btt_equipos)

            Dim toolTip As New ToolTip()
            For Each Boton In funciones.ObtenerControles(Of Button)(gb_equipos)
                Dim button As New Button()
                button = CType(Boton, Button)
                toolTip.SetToolTip(button, button.Text)
            Next

        End If

    End Sub
    ''' <summary>
    ''' Replaces the progress grid with a pivot table holding one row per equipment unit and one
    ''' column per phase.
    ''' </summary>
    Private Sub seleccionar_datagrid_equipos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        ' The old grid is removed and disposed before any check, so an empty selection or a
        ' cancelled run leaves the group box with no grid.
        For Each control In funciones.ObtenerControles(Of DataGridView)(gb_estado_avances)
            Dim dtg As New DataGridView()
            dtg = CType(control, DataGridView)
            gb_estado_avances.Controls.Remove(dtg)
            dtg.Dispose()
        Next

        Dim seleccionados_ct As New List(Of String)
        For Each control In funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim button As New Button()
            button = CType(control, Button)
            If button.Tag = 1 Then
                Dim id_ct As String = funciones.id_dato(button.Text)
                If es_id_numerico(id_ct) Then
                    seleccionados_ct.Add(id_ct.Trim())
                End If
            End If
        Next

        Dim seleccionados_te As New List(Of String)
        For Each control In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim button As New Button()
            button = CType(control, Button)
            If button.Tag = 1 Then
                Dim id_te As String = funciones.id_dato(button.Text)
                If es_id_numerico(id_te) Then
                    seleccionados_te.Add(id_te.Trim())
                End If
            End If
        Next


        If seleccionados_ct.Count > 0 And seleccionados_te.Count > 0 Then

            ' Each id is prepended with ", " and the trailing separator is then cut off. For ids 4
            ' and 9 this gives "4, " and then "9, 4, ", which is trimmed to "9, 4". The order is
            ' reversed, which does not change an IN list.
            Dim sql_ids_contraro_unidad As String = ""
            For Each id In seleccionados_ct
                sql_ids_contraro_unidad = id & ", " & sql_ids_contraro_unidad
            Next
            sql_ids_contraro_unidad = sql_ids_contraro_unidad.Substring(0, sql_ids_contraro_unidad.Length - 2)

            Dim sql_ids_tipo_equipo As String = ""
            For Each id In seleccionados_te
                sql_ids_tipo_equipo = id & ", " & sql_ids_tipo_equipo
            Next
            sql_ids_tipo_equipo = sql_ids_tipo_equipo.Substring(0, sql_ids_tipo_equipo.Length - 2)

            ' Phase labels are "[" plus the order padded to two digits, a line feed, and the phase
            ' code; order 3 with code X gives "[03]" followed by a line break and X. GROUP BY
            ' cod_fase keeps one label per phase code across the chosen types.
            Dim sql_fases As String = "SELECT CONCAT('[', LPAD(fe.orden, 2, '0'), ']', char(10), f.cod_fase) as cod_fase FROM DodoM_norravex_fases_tipo_equipo as fe
			LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
			WHERE fe.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND fe.id_tipo_equipo IN (" & sql_ids_tipo_equipo & ") GROUP BY f.cod_fase ORDER BY fe.orden ASC;"
            Dim datat_fases = New DataTable
            datat_fases = funciones.Consulta_datatable(sql_fases)

            ' This query only checks that phases exist, and stops with a message before the
            ' heavier pivot query runs.
            If datat_fases.Rows.Count = 0 Then
                MsgBox("No hay fases para el tipo de equipo indicado. Proceso Cancelado")
                Exit Sub
            End If

            ' Raising group_concat_max_len keeps the generated column list from being cut short
            ' when there are many phases. GROUP_CONCAT writes one SUM(CASE ...) expression per
            ' phase label into @sql, which is then wrapped in the outer SELECT, prepared and
            ' executed. Each doubled quote in the VB string becomes a single double quote in SQL,
            ' so the phase labels become the column names.
            sql_fases = "SET SESSION group_concat_max_len = @@max_allowed_packet;
SET @sql =NULL;
SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN e.cod_fase = ""', a.cod_fase , '"" THEN e.avance ELSE NULL END) AS ""', a.cod_fase, '""')) INTO @sql 
FROM (
			SELECT CONCAT('[', LPAD(fe.orden, 2, '0'), ']', char(10), f.cod_fase) as cod_fase FROM DodoM_norravex_fases_tipo_equipo as fe
			LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
			WHERE fe.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND fe.id_tipo_equipo IN (" & sql_ids_tipo_equipo & ") GROUP BY f.cod_fase ORDER BY fe.orden ASC
			) as a;
SET @sql = CONCAT(
    'SELECT  e.id_unidad_equipo, e.cod_equipo, e.f_anular, ',
    @sql,
    ' FROM (SELECT e.id_unidad_equipo, re.cod_equipo, CONCAT(""["", LPAD(fe.orden, 2, ""0""), ""]"", char(10), f.cod_fase) as cod_fase, a.avance, e.f_anular FROM DodoM_norravex_unidad_equipo as e 
LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_unidad_equipo=e.id_unidad_equipo and fa.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_avances_equipos as a on a.id_fase_aplicada=fa.id_fase_aplicada and a.f_eliminar IS NULL and a.f_anular IS NULL 
LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo AND fe.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase
WHERE e.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND e.id_contrato_unidad IN (" & sql_ids_contraro_unidad & ") AND re.id_tipo_equipo IN (" & sql_ids_tipo_equipo & ") ORDER BY e.id_equipo) as e
GROUP BY e.id_unidad_equipo -- WITH ROLLUP');
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

            ' The grid columns are the unit id, equipment code, cancellation date and one summed
            ' progress value per phase. A phase with no progress row shows as NULL.
            Dim datable_resultados As DataTable = funciones.Consulta_datatable(sql_fases)

            Dim datagrid_avances As New DataGridView()
            datagrid_avances = funciones.crear_datagridview(datable_resultados, "dtg_avances", 3, "1")
            gb_estado_avances.Controls.Add(datagrid_avances)
        End If
    End Sub
    ''' <summary>
    ''' Makes the clicked button the only selected one among its siblings: every button in the same
    ''' parent is reset, then the sender is marked PaleGreen with Tag 1.
    ''' </summary>
    Private Sub seleccionar_boton_unico(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim boton As New Button()
        boton = CType(sender, Button)
        For Each bt In funciones.ObtenerControles(Of Button)(boton.Parent)
            Dim btn As New Button()
            btn = CType(bt, Button)
            btn.BackColor = SystemColors.Control
            btn.Tag = 0
        Next
        sender.BackColor = Color.PaleGreen
        sender.Tag = 1

    End Sub
    ''' <summary>
    ''' Toggles a button's selection so several buttons can be selected at once. The current state
    ''' is read from BackColor, so the colour and the Tag must be kept in step.
    ''' </summary>
    Private Sub seleccionar_boton(sender As Button, e As EventArgs)

        Dim button As New Button()
        button = sender
        If button.BackColor = Color.PaleGreen Then
            button.BackColor = SystemColors.Control
            button.Tag = 0
        Else
            button.BackColor = Color.PaleGreen
            button.Tag = 1
        End If
    End Sub
    ''' <summary>
    ''' Any change of the mode radio buttons first clears the selected equipment and phase buttons,
    ''' so a selection from one mode cannot carry over into the other.
    ''' </summary>
    Private Sub cambiar_modo_configuracon_avance(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim radioboton As New RadioButton()
        radioboton = CType(sender, RadioButton)
        ' LImpiar los botones seleccionados en campo de equipos
        Dim tlp_btt_equipos As New TableLayoutPanel()
        ' Takes the first panel tagged "BTT" in gb_equipos. If none exists, the loop below runs
        ' over a new empty panel and changes nothing.
        For Each cnt In funciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If cnt.Tag = "BTT" Then
                tlp_btt_equipos = CType(cnt, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each bt In funciones.ObtenerControles(Of Button)(tlp_btt_equipos)
            Dim btn As New Button()
            btn = CType(bt, Button)
            btn.BackColor = SystemColors.Control
            btn.Tag = 0
        Next

        ' LImpiar los botones seleccionados en campo de fases
        Dim tlp_btt_fases As New TableLayoutPanel()
        ' The phase panel is found by its Name "tlp_fases", the name given when
        ' seleccionar_tipo_equipo builds it.
        For Each cnt In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If cnt.Name = "tlp_fases" Then
                tlp_btt_fases = CType(cnt, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each bt In funciones.ObtenerControles(Of Button)(tlp_btt_fases)
            Dim btn As New Button()
            btn = CType(bt, Button)
            btn.BackColor = SystemColors.Control
            btn.Tag = 0
        Next

        ' The same handler serves both radio buttons and acts on the one that changed. The avances
        ' box follows rb_avances, while rb_configurar enables or disables every button and text
        ' box that shares its parent.
        Select Case radioboton.Name

            Case "rb_avances"
                If Not radioboton.Checked Then
                    gb_avances.Enabled = False
                Else
                    gb_avances.Enabled = True
                End If

            Case "rb_configurar"
                If Not radioboton.Checked Then
                    For Each bt In funciones.ObtenerControles(Of Button)(radioboton.Parent)
                        Dim btn As New Button()
                        btn = CType(bt, Button)
                        btn.Enabled = False
                    Next
                    For Each bt In funciones.ObtenerControles(Of TextBox)(radioboton.Parent)
                        Dim btn As New TextBox()
                        btn = CType(bt, TextBox)
                        btn.Enabled = False
                    Next
                Else
                    For Each bt In funciones.ObtenerControles(Of Button)(radioboton.Parent)
                        Dim btn As New Button()
                        btn = CType(bt, Button)
                        btn.Enabled = True
                    Next
                    For Each bt In funciones.ObtenerControles(Of TextBox)(radioboton.Parent)
                        Dim btn As New TextBox()
                        btn = CType(bt, TextBox)
                        btn.Enabled = True
                    Next
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Resets every text box in the same container as the clicked button.
    ''' </summary>
    Private Sub limpiar_textbox(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim boton As New Button()
        boton = CType(sender, Button)

        For Each ctrl In funciones.ObtenerControles(Of TextBox)(boton.Parent)
            Dim txt As New TextBox()
            txt = CType(ctrl, TextBox)
            txt.ResetText()
        Next

    End Sub
    ''' <summary>
    ''' True only for a non-null value whose trimmed text is all digits. " 12 " passes, while "",
    ''' "1,2" and "-3" fail.
    ''' </summary>
    Private Shared Function es_id_numerico(valor As String) As Boolean
        Return valor IsNot Nothing AndAlso Regex.IsMatch(valor.Trim(), "^\d+$")
    End Function
End Class
