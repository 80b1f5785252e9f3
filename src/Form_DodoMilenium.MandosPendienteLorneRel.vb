' Builds the "Mandos consultas" panel: a 10 by 5 grid of buttons, where each used slot is wired to
' its own query handler and shown only when the user may run it. It also lets a real administrator
' swap the permission list for a simulated one and later restore it. The real list is saved once
' in _permisosReales, the simulated copy goes into _permisos, and the window title, the visible
' asuntos list and the shell menus are refreshed after each change. The rest runs one query that
' lists database unions missing from the latest imported WDUMP file, plus helpers for preview
' grids, totals labels, export buttons and a progress indicator around Excel export.
Imports MySqlConnector
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class Form_DodoMilenium
    Inherits Form

    ' Simulación de permisos.

    Public Function Gb_Zmandos_consultas() As GroupBox
        ' Returns a new GroupBox on every call; button visibility is decided once here, so a later
        ' change to _permisos only shows up in a group built after that change.
        Dim gb As New GroupBox

        ' Configuración obligatoria del GroupBox
        gb.Name = "gb_Wmandos_consultas"
        gb.Text = "Mandos consultas"
        gb.Dock = DockStyle.Fill
        gb.Font = New Font(gb.Font, FontStyle.Bold)

        ' Create a TableLayoutPanel
        Dim tlp As New TableLayoutPanel()
        tlp.Name = "tlp_Wmandos_consultas"
        tlp.Dock = DockStyle.Fill
        ' Fifty cells give buttonCount values 1 to 50 in row-major order, so button n sits at row
        ' (n-1)\10 and column (n-1) Mod 10; for example, 49 lands at row 4, column 8 and 50 at row
        ' 4, column 9.
        tlp.ColumnCount = 10
        tlp.RowCount = 5

        ' Configurar que las celdas llenen todo el espacio
        tlp.ColumnStyles.Clear()
        For i As Integer = 0 To tlp.ColumnCount - 1
            ' Every column gets the same percent weight (1/10 = 0.1), and percent styles are
            ' shared out in proportion, so the columns split the width evenly even though the
            ' weights do not add up to 100.
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next

        tlp.RowStyles.Clear()
        For i As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp.RowCount))
        Next

        ' Add buttons to the TableLayoutPanel
        Dim buttonCount As Integer = 1
        ' Rows form the outer loop, so numbering runs left to right and then down; changing
        ' ColumnCount moves every numbered button to another cell.
        For row = 0 To tlp.RowCount - 1
            For col = 0 To tlp.ColumnCount - 1
                Dim btn As New Button
                btn.Name = "bt_mando_consulta_" & buttonCount.ToString
                btn.Text = "Consulta " & buttonCount.ToString
                btn.Dock = DockStyle.Fill ' Asegura que los botones llenen las celdas
                btn.Margin = New Padding(2) ' Opcional: Ajusta el espacio entre los botones
                ' Only slots 1-11, 13, 49 and 50 get a caption and a handler; 12, 14 and every
                ' other number stay hidden placeholders so that the grid stays full.
                If buttonCount = 1 Then
                    btn.Text = "Pendiente LorneRel"
                    btn.Visible = TienePermisoMandoConsulta(1)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_1
                ElseIf buttonCount = 2 Then
                    btn.Text = "Producción total"
                    btn.Visible = TienePermisoMandoConsulta(2)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_2
                ElseIf buttonCount = 3 Then
                    btn.Text = "Pendientes soldar"
                    btn.Visible = TienePermisoMandoConsulta(3)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_3
                ElseIf buttonCount = 4 Then
                    btn.Text = "WDUMP soldado sin BD"
                    btn.Visible = TienePermisoMandoConsulta(4)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_4
                ElseIf buttonCount = 5 Then
                    btn.Text = "BD prod. sin WDUMP"
                    btn.Visible = TienePermisoMandoConsulta(5)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_5
                ElseIf buttonCount = 6 Then
                    btn.Text = "Panel resumen"
                    btn.Visible = TienePermisoMandoConsulta(6)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_6
                ElseIf buttonCount = 7 Then
                    btn.Text = "WDUMP caract. sin BD"
                    btn.Visible = TienePermisoMandoConsulta(7)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_7
                ElseIf buttonCount = 8 Then
                    btn.Text = "Resumen áreas"
                    btn.Visible = TienePermisoMandoConsulta(8)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_8
                ElseIf buttonCount = 9 Then
                    btn.Text = "BD sold., EP sin Weld"
                    btn.Visible = TienePermisoMandoConsulta(9)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_9
                ElseIf buttonCount = 10 Then
                    btn.Text = "Producción bridadas"
                    btn.Visible = TienePermisoMandoConsulta(10)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_10
                ElseIf buttonCount = 11 Then
                    btn.Text = "END sin producción"
                    btn.Visible = TienePermisoMandoConsulta(11)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_11
                ElseIf buttonCount = 12 Then
                    btn.Visible = False
                ElseIf buttonCount = 13 Then
                    btn.Text = "Backlog END"
                    btn.Visible = TienePermisoMandoConsulta(13)
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_13
                ElseIf buttonCount = 14 Then
                    btn.Visible = False
                ElseIf buttonCount = 49 Then
                    btn.Text = "Simular permisos"
                    ' Unlike the query buttons, this one depends on the real administrator flag
                    ' rather than on TienePermisoMandoConsulta, so a simulated profile cannot hide
                    ' it or reveal it.
                    btn.Visible = _authEsAdministrador
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_49
                ElseIf buttonCount = 50 Then
                    btn.Text = "Telemetría UI"
                    ' Visibility comes from EsUsuarioConsultaTelemetria, not from the numbered
                    ' permission check used by the query buttons.
                    btn.Visible = EsUsuarioConsultaTelemetria()
                    AddHandler btn.MouseClick, AddressOf Ejecutar_mando_consulta_50
                Else
                    btn.Visible = False
                End If

                ' Add buttons to the GroupBox's TableLayoutPanel
                tlp.Controls.Add(btn, col, row)
                buttonCount += 1
            Next
        Next

        gb.Controls.Add(tlp)
        ' gb.Controls holds only the TableLayoutPanel, so this gives it a regular font that the
        ' buttons inherit, while the GroupBox caption stays bold.
        For Each ctrol As Control In gb.Controls
            ctrol.Font = New Font(gb.Font, FontStyle.Regular)
        Next
        Return gb
    End Function

    ''' <summary>Solo alcanzable con botón visible, es decir administrador real.</summary>
    Private Sub Ejecutar_mando_consulta_49(sender As Object, e As MouseEventArgs)
        ' Repeats the visibility condition so that the simulation dialog opens only while
        ' _authEsAdministrador is set.
        If Not _authEsAdministrador Then
            MessageBox.Show(Me, "Solo administradores (rol admin) pueden simular permisos.", "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Using dlg As New PermissionSimulacionDlg(Me)
            ' Any result other than OK leaves the current permissions, whether real or simulated,
            ' untouched.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Restaurar is checked first, so a result that has both Restaurar and Aplicar set
            ' restores.
            If dlg.Resultado.Restaurar Then
                RestaurarPermisosRealesTrasSimulacion()
            ElseIf dlg.Resultado.Aplicar AndAlso dlg.Resultado.Permisos IsNot Nothing Then
                AplicarSimulacionPermisos(dlg.Resultado.Permisos, dlg.Resultado.Etiqueta, dlg.Resultado.CodEmpleadoAsuntos, dlg.Resultado.IncluirAsuntosEmpleado)
            End If
        End Using
    End Sub

    Public Sub AplicarSimulacionPermisos(permisosSim As ArrayList, etiqueta As String, codEmpleadoAsuntos As Integer, incluirAsuntosEmpleado As Boolean)
        If permisosSim Is Nothing Then Exit Sub
        ' The real list is saved only on the first simulation; chaining simulations keeps the
        ' first copy. For example, real A, then simulate B, then simulate C, then restore gives
        ' back A, not B.
        If Not _simulacionPermisosActiva Then _permisosReales = ClonarArrayListPermisos(_permisos)
        ' Stores a separate list, so adding or removing entries in the dialog's list later does
        ' not change the active permissions; the entries themselves are not copied.
        _permisos = ClonarArrayListPermisos(permisosSim)
        _simulacionPermisosActiva = True
        _simulacionPermisosEtiqueta = If(etiqueta, "").Trim()
        ' A code of 0 means no employee is attached to the simulation, either because the option
        ' is off or because no positive code was given.
        If incluirAsuntosEmpleado AndAlso codEmpleadoAsuntos > 0 Then
            _simulacionCodEmpleadoAsuntos = codEmpleadoAsuntos
        Else
            _simulacionCodEmpleadoAsuntos = 0
        End If
        ' The three refreshes run only after every simulation field is set, and in the same order
        ' as in the restore path.
        ActualizarTituloSimulacionPermisos()
        RecargarListaAsuntosTrasSimulacion()
        RefrescarMenusShellPorPermisos()
        MessageBox.Show(Me, "Simulación aplicada: " & _simulacionPermisosEtiqueta & vbCrLf & "Usuario real (auth_id) sigue siendo " & _auth_id & "." & vbCrLf & "El menú lateral y los accesos directos se han actualizado al perfil simulado." & vbCrLf & "Cierre formularios abiertos y vuelva a abrirlos para ver botones internos según el perfil.", "Simular permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub RestaurarPermisosRealesTrasSimulacion()
        ' When no snapshot exists, for example on a restore without an active simulation,
        ' _permisos is left as it is but the simulation flags are still cleared.
        If _permisosReales IsNot Nothing Then _permisos = ClonarArrayListPermisos(_permisosReales)
        _permisosReales = Nothing
        _simulacionPermisosActiva = False
        _simulacionPermisosEtiqueta = ""
        _simulacionCodEmpleadoAsuntos = 0
        ActualizarTituloSimulacionPermisos()
        RecargarListaAsuntosTrasSimulacion()
        RefrescarMenusShellPorPermisos()
        MessageBox.Show(Me, "Permisos reales restaurados. auth_id=" & _auth_id & ".", "Simular permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Copies the entries one by one into a new list; a Nothing source gives an empty list, so
    ''' callers never receive Nothing.
    ''' </summary>
    Private Shared Function ClonarArrayListPermisos(origen As ArrayList) As ArrayList
        Dim dest As New ArrayList()
        If origen Is Nothing Then Return dest
        For Each it In origen
            dest.Add(it)
        Next
        Return dest
    End Function

    Private Sub ActualizarTituloSimulacionPermisos()
        ' The base title is captured on the first call, before any SIM suffix is added, so turning
        ' simulation off returns to it; with base "DodoMilenium", label "Jefe" and auth 12, the
        ' title becomes "DodoMilenium  ·  SIM: Jefe (auth=12)".
        If String.IsNullOrEmpty(_tituloVentanaBase) Then _tituloVentanaBase = Me.Text
        If _simulacionPermisosActiva Then
            Me.Text = _tituloVentanaBase & "  ·  SIM: " & _simulacionPermisosEtiqueta & " (auth=" & _auth_id & ")"
        Else
            Me.Text = _tituloVentanaBase
        End If
    End Sub

    Private Sub RecargarListaAsuntosTrasSimulacion()
        ' External users keep their asuntos list unchanged across simulation changes.
        If _es_usuario_externo Then Exit Sub
        If todos_datos Is Nothing Then todos_datos = New List(Of String)()
        Dim consultasSql As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nuevos = func.consulta_lista_string(consultasSql.SqlAsuntosVisiblesEmpleado(CodEmpleadoParaAsuntosVisibles()))
        todos_datos.Clear()
        If nuevos IsNot Nothing Then
            For Each s In nuevos
                todos_datos.Add(s)
            Next
        End If
        If _empleadoAsuntosUi IsNot Nothing Then _empleadoAsuntosUi.todosEmpleados = todos_datos
    End Sub

    ''' <summary>
    ''' Returns one row per live union of the current asunto that is absent from the latest WDUMP
    ''' import for that asunto, together with its area, geometry, WPS, welding data and inch totals.
    ''' It throws InvalidOperationException when there is no connection, no usable table suffix or
    ''' no WDUMP file.
    ''' </summary>
    Private Function EjecutarConsulta_mando_datos_genericos_no_importables() As DataTable
        Dim dt As New DataTable()
        Dim conex As New Conexion(Nothing)

        Try
            If Not conex.IsOpen Then conex.AbrirConexion(True)
            If Not conex.IsOpen Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If

            ' Keeps the connection open across the three commands below; the Finally block always
            ' resumes auto-close and closes the connection, even when a check throws.
            conex.SuspenderAutoCierreConexion()

            ' Resolver sufijo dinámico de tablas/campos para este asunto.
            Dim txtAsunto As String = ""
            Using cmd As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", conex.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim scalar = cmd.ExecuteScalar()
                If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then
                    txtAsunto = Convert.ToString(scalar)
                End If
            End Using

            ' Turns the asunto name into the table-name part. For example, "Planta Norte-2"
            ' becomes "Planta_Norte_2" and then "planta_norte_2", and " (X) " becomes "_X_" and
            ' then "x". A missing name, or one made only of symbols, gives an empty suffix and
            ' throws.
            Dim suffix As String = Regex.Replace(If(txtAsunto, ""), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            If String.IsNullOrWhiteSpace(suffix) Then
                Throw New InvalidOperationException("No se pudo resolver el sufijo de tablas dinámicas para el asunto.")
            End If

            Dim tbl_import_wdump_ids As String = "DodoM_import_" & suffix & "_wdump_ids"
            Dim tbl_import_wdump As String = "DodoM_import_" & suffix & "_wdump_csv"

            ' Si no hay fichero WDUMP, no hay base para comparar "sin WDUMP".
            Dim id_fichero_wdump_ultimo As Long = 0
            ' Takes the highest file id among this asunto's files whose type code is WDUMP once
            ' trimmed and upper-cased; IFNULL makes "no such file" come back as 0, which the next
            ' check rejects.
            Using cmd As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) FROM dodoM_import_ficheros f INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero WHERE f.id_asunto = @id_asunto AND UPPER(TRIM(tf.cod_tipo_fichero)) = 'WDUMP';", conex.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim scalar = cmd.ExecuteScalar()
                If scalar IsNot Nothing AndAlso scalar IsNot DBNull.Value Then
                    Long.TryParse(Convert.ToString(scalar), id_fichero_wdump_ultimo)
                End If
            End Using
            If id_fichero_wdump_ultimo <= 0 Then
                Throw New InvalidOperationException("No existe último fichero WDUMP descargado para el asunto " & _asunto.ToString & ".")
            End If

            ' The generated joins must define the aliases wdump_por_id and wdump_por_clave, and
            ' they use the @id_fichero_ultimo parameter that is bound further down. The WHERE
            ' clause keeps only unions for which neither join found a match, which makes it an
            ' anti-join against the latest WDUMP.
            Dim joinsWdumpUltimo As String = importacion_datos_cliente.SqlLeftJoinsUnionPresentesStagingWdump(tbl_import_wdump, tbl_import_wdump_ids, "@id_fichero_ultimo")
            ' A union's WPS is chosen per specification and union type. Procedures that match both
            ' GTAW/TIG and SMAW/MMA score 300, GTAW/TIG alone scores 200, SMAW/MMA alone scores
            ' 100 and anything else 10, and ties go to the lowest id. GROUP_CONCAT orders the ids
            ' and SUBSTRING_INDEX keeps the first, so ids 7 (SMAW) and 4 (GTAW) give "4,7" and
            ' then 4. Using <=> lets a NULL specification match NULL, and t_ref still supplies
            ' cod_tramo when the tramo is deleted.
            Dim sqlmando As String = "SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo,
    u.cod_union,
    CASE
        WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1
        ELSE 0
    END AS soporte,
    IFNULL(CAST(dia.diametro_centesimal AS CHAR), '') AS diametro,
    IFNULL(s.schedule, '') AS schedule,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    IFNULL(mat.material, '') AS material,
    IFNULL(CAST(gu.cod_especificacion AS CHAR), '') AS especificacion,
    IFNULL(wps_calc.procedimiento, '') AS wps_calculado,
    IFNULL(wps_prod.procedimiento, '') AS wps_guardado,
    p.fecha_soldado,
    CASE WHEN p.fecha_soldado IS NULL THEN '' WHEN IFNULL(p.is_soldado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_soldado,
    IFNULL(CAST(emp_sold.cod_soldador_Portugal AS CHAR), '') AS soldador1,
    " & ProduccionPulgadasSql.SqlExprPulgadasSop("u", "dia.diametro_centesimal") & " AS `pulgadas sop`,
    " & ProduccionPulgadasSql.SqlExprPulgadasSinSop("u", "tu", "dia.diametro_centesimal") & " AS `pulgadas sin sop`,
    IFNULL(corte.motivo, '') AS descripcion,
    IFNULL(mot.descripcion, '') AS motivo_generico,
    'En BD, ausente en último WDUMP importado' AS incidencia
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
        ON i.id_isometrico = u.id_isometrico
       AND i.f_eliminar IS NULL
       AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t
       ON t.id_tramo = u.id_tramo
      AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t_ref
       ON t_ref.id_tramo = u.id_tramo
LEFT JOIN gstpr_wm_datos_produccion_union p
       ON p.id_union = u.id_union
      AND p.f_eliminar IS NULL
LEFT JOIN (SELECT c.id_union, MAX(c.id_datos_union_cortada) AS id_max
           FROM gstpr_wm_datos_uniones_cortadas c
           WHERE c.f_eliminar IS NULL
           GROUP BY c.id_union) cx
       ON cx.id_union = u.id_union
LEFT JOIN gstpr_wm_datos_uniones_cortadas corte
       ON corte.id_datos_union_cortada = cx.id_max
      AND IFNULL(corte.is_nueva, 0) = 1
LEFT JOIN DodoM_motivos_genericos_nueva_union mot
       ON mot.id_motivo_nueva_union = corte.id_motivo_nueva_union
      AND mot.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union
      AND gu.f_eliminar IS NULL
" & ProduccionPulgadasSql.SqlJoinTipoUnion("gu", "tu") & "
LEFT JOIN gstpr_wm_ubicacion ub
       ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu
       ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru
       ON ru.id_unidad = cu.id_unidad
      AND ru.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros dia
       ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_iso_material mat
       ON mat.id_material = gu.material
LEFT JOIN gstpr_iso_schedule s
       ON s.id_schedule = gu.`schedule`
      AND s.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps wps_prod
       ON wps_prod.id_wps = p.wps
      AND wps_prod.f_eliminar IS NULL
LEFT JOIN (
    SELECT
        h.id_especificacion,
        h.id_tipo_union,
        CAST(SUBSTRING_INDEX(
            GROUP_CONCAT(
                h.id_wps ORDER BY
                (CASE
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG'
                     AND UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 300
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG' THEN 200
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 100
                    ELSE 10
                 END) DESC,
                h.id_wps ASC SEPARATOR ','
            ),
            ',', 1
        ) AS UNSIGNED) AS id_wps_pref
    FROM DodoM_combinaciones_wps_hash h
    INNER JOIN gstpr_calidad_wps wx
           ON wx.id_wps = h.id_wps
          AND wx.f_eliminar IS NULL
    WHERE h.f_eliminar IS NULL
    GROUP BY h.id_especificacion, h.id_tipo_union
) w_pref
       ON w_pref.id_especificacion <=> gu.cod_especificacion
      AND w_pref.id_tipo_union <=> gu.tipo_union
LEFT JOIN gstpr_calidad_wps wps_calc
       ON wps_calc.id_wps = w_pref.id_wps_pref
      AND wps_calc.f_eliminar IS NULL
LEFT JOIN empleados emp_sold
       ON emp_sold.cod_empleado = p.soldador1
" & joinsWdumpUltimo & "
WHERE u.f_eliminar IS NULL
  AND wdump_por_id.id_union IS NULL
  AND wdump_por_clave.iso_key IS NULL
ORDER BY area, i.cod_isometrico, cod_tramo, u.cod_union;"

            Using cmd As New MySqlCommand(sqlmando, conex.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@id_fichero_ultimo", id_fichero_wdump_ultimo)
                ' The timeout is 600 seconds, because the query joins many tables and runs the
                ' grouped WPS subquery.
                cmd.CommandTimeout = 600
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using

        Finally
            ' Runs whether the query succeeded or threw; exceptions are not caught here and reach
            ' the caller.
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Oculta las columnas id_* de los grids de consultas de mandos.
    ''' </summary>
    Private Shared Sub OcultarColumnasIdEnGridMando(dgv As DataGridView)
        ' The prefix test ignores case, so columns named "ID_x" or "Id_x" are hidden as well.
        If dgv Is Nothing Then Exit Sub
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Name.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
                col.Visible = False
            End If
        Next
    End Sub

    Private Shared Sub PrepararGridPreviewMando(dgv As DataGridView)
        ' En mandos cada columna visible reparte el ancho del grid; sin esta línea
        ' el DataGridView arrastraba tamaños manuales no deseados.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Header height is fixed and rows are not auto-sized, which keeps large results from being
        ' measured row by row.
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
    End Sub

    ''' <summary>
    ''' The lambda captures the grid and drops its DataSource when the form starts closing; any
    ''' exception while unbinding is swallowed so that closing is never blocked.
    ''' </summary>
    Private Shared Sub DesvincularGridPreviewAlCerrar(frm As Form, dgv As DataGridView)
        AddHandler frm.FormClosing, Sub(sender, e)
                                        Try
                                            dgv.DataSource = Nothing
                                        Catch
                                        End Try
                                    End Sub
    End Sub

    ''' <summary>
    ''' Returns the base table itself, not a copy, when there is no filter and the view still shows
    ''' every row. Otherwise it builds a table with the same schema holding only the visible rows,
    ''' in view order; for example, 120 base rows filtered down to 30 give a 30-row table.
    ''' </summary>
    Private Shared Function DataTableDesdeBindingSource(bs As BindingSource, tablaBase As DataTable) As DataTable
        If tablaBase Is Nothing Then Return New DataTable()
        If bs Is Nothing OrElse (String.IsNullOrEmpty(bs.Filter) AndAlso bs.Count = tablaBase.Rows.Count) Then
            Return tablaBase
        End If

        ' Con filtro aplicado, las filas de la tabla base no coinciden con la vista mostrada.
        ' Para exportar exactamente lo que se ve recorremos bs.List.
        Dim dtVisible As DataTable = tablaBase.Clone()
        For Each item As Object In bs.List
            Dim rowView As DataRowView = TryCast(item, DataRowView)
            ' Entries that are not DataRowView items are skipped, so a BindingSource that is not
            ' bound to a DataTable yields an empty result.
            If rowView Is Nothing Then Continue For
            dtVisible.ImportRow(rowView.Row)
        Next
        Return dtVisible
    End Function

    ''' <summary>Texto de totales para una consulta donde BindingSource es el origen principal.</summary>
    Private Shared Function FormatearEtiquetaTotalesConsulta2(bs As BindingSource, totalBasePeriodo As Integer) As String
        ' Uses DataTable.Compute for the two inch sums only when the view is unfiltered and shows
        ' every base row; otherwise it adds up the visible rows one by one. The diametro total is
        ' always summed row by row.
        If bs Is Nothing Then Return "Total filas: 0"
        Dim filtradas As Integer = bs.Count
        Dim totalCenAcum As Decimal = 0D
        Dim totalSopAcum As Decimal = 0D
        Dim totalSinSopAcum As Decimal = 0D

        Dim dtBase As DataTable = TryCast(bs.DataSource, DataTable)
        If dtBase IsNot Nothing AndAlso String.IsNullOrEmpty(bs.Filter) AndAlso filtradas = dtBase.Rows.Count Then
            totalSopAcum = LeerDecimalAgregado(dtBase, "SUM([pulgadas sop])")
            totalSinSopAcum = LeerDecimalAgregado(dtBase, "SUM([pulgadas sin sop])")
            For Each row As DataRow In dtBase.Rows
                totalCenAcum += LeerDecimalCelda(row, "diametro")
            Next
        Else
            For Each item As Object In bs.List
                Dim rowView As DataRowView = TryCast(item, DataRowView)
                If rowView IsNot Nothing AndAlso rowView.Row IsNot Nothing Then
                    totalCenAcum += LeerDecimalCelda(rowView.Row, "diametro")
                    totalSopAcum += LeerDecimalCelda(rowView.Row, "pulgadas sop")
                    totalSinSopAcum += LeerDecimalCelda(rowView.Row, "pulgadas sin sop")
                End If
            Next
        End If

        Dim sufijoFiltrada As String = "Total filas: " & filtradas.ToString(CultureInfo.InvariantCulture)
        ' The period total is added only when it is known and differs from the visible count; for
        ' example, 30 of 120 gives "Total filas: 30 (de 120 en periodo)".
        If totalBasePeriodo > 0 AndAlso filtradas <> totalBasePeriodo Then
            sufijoFiltrada &= " (de " & totalBasePeriodo.ToString(CultureInfo.InvariantCulture) & " en periodo)"
        End If
        ' The "0.##" format drops trailing zeros, so 3 prints as "3" and 12.5 as "12.5", always
        ' with a dot as the decimal separator.
        Return sufijoFiltrada &
               "  |  Total pulgadas centesimales: " & totalCenAcum.ToString("0.##", CultureInfo.InvariantCulture) &
               "  |  Total pulgadas sop: " & totalSopAcum.ToString("0.##", CultureInfo.InvariantCulture) &
               "  |  Total pulgadas sin sop: " & totalSinSopAcum.ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A SUM over no rows gives DBNull, and a missing column or bad expression throws; all of these
    ''' end up as 0, so a table without the inch columns shows zero totals.
    ''' </summary>
    Private Shared Function LeerDecimalAgregado(dt As DataTable, expresion As String) As Decimal
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0D
        Try
            Dim valor = dt.Compute(expresion, Nothing)
            If valor Is Nothing OrElse valor Is DBNull.Value Then Return 0D
            Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
        Catch
            Return 0D
        End Try
    End Function

    ''' <summary>
    ''' The export button closes the form with OK only when the optional validator is absent or
    ''' returns True; on False the preview stays open.
    ''' </summary>
    Private Shared Sub AnadirBotonesExportacionPreview(host As FlowLayoutPanel, frm As Form, Optional validarAntesExportar As Func(Of Boolean) = Nothing)
        ' Botones finales: exportar con márgenes, cancelar pegado.
        Dim btn_exportar As New Button() With {.Text = "Exportar Excel", .AutoSize = True, .Margin = New Padding(16, 6, 4, 0)}
        Dim btn_cancelar As New Button() With {.Text = "Cerrar sin exportar", .AutoSize = True, .Margin = New Padding(4, 6, 0, 0)}
        AddHandler btn_exportar.Click, Sub(sender, e)
                                           If validarAntesExportar IsNot Nothing AndAlso Not validarAntesExportar() Then Exit Sub
                                           frm.DialogResult = DialogResult.OK
                                           frm.Close()
                                       End Sub
        AddHandler btn_cancelar.Click, Sub(sender, e)
                                           frm.DialogResult = DialogResult.Cancel
                                           frm.Close()
                                       End Sub
        host.Controls.Add(btn_exportar)
        host.Controls.Add(btn_cancelar)
        ' Pressing Escape triggers the cancel button, so closing by keyboard also yields
        ' DialogResult.Cancel.
        frm.CancelButton = btn_cancelar
    End Sub

    Private Sub EjecutarExportacionExcelMando(generar As Func(Of Boolean), mensajeExito As Func(Of String))
        ' Usamos el ProgressBar como indicador: hay que mostrarlo manualmente
        ' antes de tocar el Excel COM: DoEvents no pinta el control oculto y los
        ' 5-10 s del Interop congelaban la ventana anclada (parecía un bloqueo).
        ProgressBar1.Style = ProgressBarStyle.Marquee
        ProgressBar1.MarqueeAnimationSpeed = 30
        ProgressBar1.Visible = False
        ProgressBar1.Visible = True
        Application.DoEvents()
        Try
            ' The generator runs on the UI thread. If it throws, no message box appears; Finally
            ' hides the bar and the exception reaches the caller.
            Dim exito = generar.Invoke()
            ' Ocultar y dejar que WM_PAINT pueda pintar limpio antes del MsgBox
            ProgressBar1.Visible = False
            Application.DoEvents()
            UiWait.PrepareForDialog()
            ' A False result shows a generic error, and the success text is built only when the
            ' export succeeded.
            If exito Then
                MsgBox(mensajeExito.Invoke())
            Else
                MsgBox("Se ha producido un error al generar el Excel.")
            End If
        Finally
            ProgressBar1.Visible = False
        End Try
    End Sub

End Class
