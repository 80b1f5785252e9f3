' Loads the welds of the current _asunto that have no weld date, shows them in a modal grid where
' the user picks rows into an in-memory batch, and returns that batch or passes its ids to a
' production breakdown form. EjecutarConsulta_mando_datos_genericos_pendientes_soldar fills the
' table that MostrarVistaPreviaConsultaPendientesSoldarConMemoria copies and shows. The preview's
' batch button calls AbrirDesgloseProduccionModoLote, which first runs
' FiltrarUnionesLotePendientesSoldadura to re-check against the database which saved ids are still
' unwelded. The remaining shared helpers build export tables by dropping columns, and read or sum
' decimal cells with fallback parsing.
Imports System.Globalization
Imports MySqlConnector
Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a new table with every column of datos except id_union, diametro and motivo_resumen,
    ''' keeping the order and data type of the columns that remain, then copies each row's values by
    ''' column name. A Nothing input gives an empty table, and so does a table whose only columns
    ''' are the dropped ones.
    ''' </summary>
    Private Shared Function PrepararDataTableExportacionLorneRelConsulta5(datos As DataTable) As DataTable
        If datos Is Nothing Then Return New DataTable()

        ' Names are matched ignoring case, so a column named "ID_Union" is dropped too.
        Dim columnasEliminar As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "id_union",
            "diametro",
            "motivo_resumen"
        }

        Dim datosLimpios As New DataTable()
        For Each columna As DataColumn In datos.Columns
            If Not columnasEliminar.Contains(columna.ColumnName) Then
                ' Only the name and type go into the new column, so defaults, expressions and
                ' constraints of the source column are not carried over.
                datosLimpios.Columns.Add(columna.ColumnName, columna.DataType)
            End If
        Next

        For Each fila As DataRow In datos.Rows
            Dim nueva As DataRow = datosLimpios.NewRow()
            For Each columna As DataColumn In datosLimpios.Columns
                ' This loops over the kept columns, so the lookup in fila always finds a column
                ' with the same name.
                nueva(columna.ColumnName) = fila(columna.ColumnName)
            Next
            datosLimpios.Rows.Add(nueva)
        Next

        Return datosLimpios
    End Function

    ''' <summary>
    ''' Works like the LorneRel helper above, but keeps motivo_resumen and drops only id_union and
    ''' diametro.
    ''' </summary>
    Private Shared Function PrepararDataTableExportacionConsulta9(datos As DataTable) As DataTable
        If datos Is Nothing Then Return New DataTable()

        Dim columnasEliminar As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "id_union",
            "diametro"
        }

        Dim datosLimpios As New DataTable()
        For Each columna As DataColumn In datos.Columns
            If Not columnasEliminar.Contains(columna.ColumnName) Then
                datosLimpios.Columns.Add(columna.ColumnName, columna.DataType)
            End If
        Next

        For Each fila As DataRow In datos.Rows
            Dim nueva As DataRow = datosLimpios.NewRow()
            For Each columna As DataColumn In datosLimpios.Columns
                nueva(columna.ColumnName) = fila(columna.ColumnName)
            Next
            datosLimpios.Rows.Add(nueva)
        Next

        Return datosLimpios
    End Function

    ''' <summary>
    ''' Returns one row per weld of the current _asunto that is not deleted or annulled and whose
    ''' production date fecha_soldado is NULL. Because production data is LEFT JOINed, this includes
    ''' welds that have no production row at all. Lookup columns fall back to empty strings, and
    ''' turno_* is blank when its date is NULL, 'Noche' when its flag is 1 and 'Día' otherwise.
    ''' fecha_cortado is the latest non-deleted cut date. Rows are ordered by area, isometric, tramo
    ''' and weld code.
    ''' </summary>
    Private Function EjecutarConsulta_mando_datos_genericos_pendientes_soldar() As DataTable
        '*** MANDO: datos genéricos pendientes de soldar
        Dim salida As New DataTable
        Dim conexion1 As New Conexion(Nothing)
        ' There is no Catch, so query or connection errors reach the caller, while Finally still
        ' closes the connection.
        Try
            If conexion1.IsOpen() = False Then
                conexion1.AbrirConexion(True)
            End If

            ' wps_calculado comes from w_pref, which takes one WPS per (especificacion,
            ' tipo_union) pair. Procedures naming both GTAW/TIG and SMAW/MMA score 300, GTAW/TIG
            ' alone 200, SMAW/MMA alone 100 and anything else 10. Ties go to the lowest id_wps,
            ' and SUBSTRING_INDEX keeps the first id of the ordered GROUP_CONCAT. For example, id
            ' 7 'SMAW' and id 4 'GTAW+SMAW' give 4. The <=> joins are NULL-safe, so a NULL
            ' especificacion matches a NULL group.
            Dim sql As String =
"SELECT
    u.id_union,
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo,
    u.cod_union,
    IFNULL(CAST(dia.diametro_centesimal AS CHAR), '') AS diametro,
    IFNULL(s.schedule, '') AS schedule,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    IFNULL(mat.material, '') AS material,
    IFNULL(CAST(gu.cod_especificacion AS CHAR), '') AS especificacion,
    IFNULL(wps_calc.procedimiento, '') AS wps_calculado,
    IFNULL(wps_prod.procedimiento, '') AS wps_guardado,
    p.fecha_armado,
    p.fecha_punteado,
    p.fecha_soldado,
    CASE WHEN p.fecha_armado IS NULL THEN '' WHEN IFNULL(p.is_armado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_armado,
    CASE WHEN p.fecha_punteado IS NULL THEN '' WHEN IFNULL(p.is_punteado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_punteado,
    CASE WHEN p.fecha_soldado IS NULL THEN '' WHEN IFNULL(p.is_soldado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_soldado,
    corte.f_corte AS fecha_cortado,
    IFNULL(CAST(p.montador1 AS CHAR), '') AS montador,
    IFNULL(CAST(p.tubero1 AS CHAR), '') AS tubero,
    IFNULL(CAST(p.soldador1 AS CHAR), '') AS soldador,
    IFNULL(CAST(p.soldador1 AS CHAR), '') AS soldador1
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
LEFT JOIN (SELECT c.id_union, MAX(c.f_corte) AS f_corte
           FROM gstpr_wm_datos_uniones_cortadas c
           WHERE c.f_eliminar IS NULL
           GROUP BY c.id_union) corte
       ON corte.id_union = u.id_union
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union
      AND gu.f_eliminar IS NULL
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
WHERE u.f_eliminar IS NULL
  AND u.f_anular IS NULL
  AND p.fecha_soldado IS NULL
ORDER BY area, i.cod_isometrico, cod_tramo, u.cod_union;"

            Using comando As New MySqlCommand(sql, conexion1.conexion)
                ' @id_asunto is the only parameter in the SQL, and CommandTimeout is in seconds.
                comando.Parameters.AddWithValue("@id_asunto", _asunto)
                comando.CommandTimeout = 240
                Using adaptador As New MySqlDataAdapter(comando)
                    ' Fill creates the columns from the result schema, so salida keeps all the SQL
                    ' aliases even when no rows come back.
                    adaptador.Fill(salida)
                End Using
            End Using

        Finally
            conexion1.CerrarConexion()
        End Try

        Return salida
    End Function

    ''' <summary>
    ''' Shows a maximized modal grid over a copy of datosIniciales, so the caller's table is never
    ''' edited. It returns the rows saved in memory without the seleccionar column, paired with True
    ''' only when the dialog was closed through Generar. Closing the window in any other way still
    ''' returns whatever memory holds, but with False.
    ''' </summary>
    Private Function MostrarVistaPreviaConsultaPendientesSoldarConMemoria(titulo As String, datosIniciales As DataTable) As Tuple(Of DataTable, Boolean)
        Dim datosPreview As DataTable = If(datosIniciales Is Nothing, New DataTable(), datosIniciales.Copy())

        ' The checkbox column goes in front of the query columns as a Boolean that defaults to
        ' False.
        If datosPreview.Columns.Contains("seleccionar") = False Then
            Dim colSeleccion As New DataColumn("seleccionar", GetType(Boolean)) With {.DefaultValue = False}
            datosPreview.Columns.Add(colSeleccion)
            colSeleccion.SetOrdinal(0)
        End If

        ' Clone copies only the schema, so memory starts empty with the same columns as the
        ' preview, seleccionar included. idsMemoria is the set of ids held alongside it.
        Dim datosMemoria As DataTable = datosPreview.Clone()
        Dim idsMemoria As New HashSet(Of Integer)()
        Dim dv As DataView = datosPreview.DefaultView
        ' The CellValueChanged handler ignores edits while this is True. Its only other use is
        ' being handed to AplicarFiltroIsometrico.
        Dim actualizandoFiltroIsometrico As Boolean = False

        Dim guardadoExitoso As Boolean = False
        Using formularioPrevio As New Form()
            formularioPrevio.Text = titulo
            formularioPrevio.StartPosition = FormStartPosition.CenterParent
            formularioPrevio.WindowState = FormWindowState.Maximized

            Dim layoutPrincipal As New TableLayoutPanel()
            layoutPrincipal.Dock = DockStyle.Fill
            layoutPrincipal.ColumnCount = 1
            layoutPrincipal.RowCount = 2
            layoutPrincipal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layoutPrincipal.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutPrincipal.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            Dim panelBotones As New FlowLayoutPanel()
            panelBotones.Dock = DockStyle.Fill
            panelBotones.AutoSize = True
            panelBotones.WrapContents = True
            panelBotones.Padding = New Padding(8, 6, 8, 6)

            Dim lblTextoSeleccion As New Label()
            lblTextoSeleccion.AutoSize = True
            lblTextoSeleccion.Font = New Font("Tahoma", 9, FontStyle.Bold)
            lblTextoSeleccion.Margin = New Padding(0, 8, 12, 0)

            Dim lblIsometrico As New Label()
            lblIsometrico.Text = "Isométrico:"
            lblIsometrico.AutoSize = True
            lblIsometrico.Margin = New Padding(0, 10, 4, 0)

            Dim cmbFiltroIsometrico As New ComboBox()
            cmbFiltroIsometrico.DropDownStyle = ComboBoxStyle.DropDown
            cmbFiltroIsometrico.Width = 170
            cmbFiltroIsometrico.AutoCompleteMode = AutoCompleteMode.SuggestAppend
            cmbFiltroIsometrico.AutoCompleteSource = AutoCompleteSource.ListItems

            Dim lblScroll As New Label()
            lblScroll.AutoSize = True
            lblScroll.Margin = New Padding(12, 10, 8, 0)

            Dim lblAncho As New Label()
            lblAncho.AutoSize = True
            lblAncho.Margin = New Padding(12, 10, 8, 0)

            Dim btnGuardarMemoria As New Button()
            btnGuardarMemoria.Text = "Guardar en memoria"
            btnGuardarMemoria.AutoSize = True

            Dim btnGenerar As New Button()
            btnGenerar.Text = "Generar"
            btnGenerar.AutoSize = True

            Dim btnReset As New Button()
            btnReset.Text = "Reset"
            btnReset.AutoSize = True

            Dim btnAbrirModoLote As New Button()
            btnAbrirModoLote.Text = "Abrir en desglose producción"
            btnAbrirModoLote.AutoSize = True

            Dim dgvPreview As New DataGridView()
            dgvPreview.Name = "dgv_preview_consulta_pendientes_soldar"
            dgvPreview.Dock = DockStyle.Fill
            dgvPreview.ReadOnly = False
            dgvPreview.AllowUserToAddRows = False
            dgvPreview.AllowUserToDeleteRows = False

            ' The grid is prepared before binding, and it is bound to the DataView, so filters
            ' applied to dv change what the grid shows.
            PrepararGridPreviewMando(dgvPreview)
            dgvPreview.DataSource = dv

            ' A checkbox click otherwise stays uncommitted until the cell loses focus. Committing
            ' it here makes CellValueChanged fire at once.
            AddHandler dgvPreview.CurrentCellDirtyStateChanged,
                Sub()
                    If dgvPreview.IsCurrentCellDirty Then
                        dgvPreview.CommitEdit(DataGridViewDataErrorContexts.Commit)
                    End If
                End Sub

            ' Like every handler below, this builds a new PreviewConsultaPendientesSoldar over the
            ' same captured table, id set and label. Nothing held by one instance carries over to
            ' the next event.
            Dim actualizarTextoSeleccion As System.Action =
            Sub()
                Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion)
                preview.ActualizarTextoSeleccion()
            End Sub

            Dim actualizarGridPreview As System.Action =
            Sub()
                Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion)
                preview.ActualizarPreviewPorMemoria(dgvPreview, dv, datosMemoria, idsMemoria, lblTextoSeleccion)
            End Sub

            cmbFiltroIsometrico.Items.Add("Todos")

            For Each codigoIso As String In ObtenerCodigosIsometricosDesdeDataTable(datosPreview)
                cmbFiltroIsometrico.Items.Add(codigoIso)
            Next

            ' The index is set before the handlers are attached, so the initial selection does not
            ' run a filter.
            cmbFiltroIsometrico.SelectedIndex = 0

            AddHandler cmbFiltroIsometrico.SelectedIndexChanged,
                Sub()
                    Dim filtroIsometrico As String = If(cmbFiltroIsometrico.SelectedItem Is Nothing, "Todos", cmbFiltroIsometrico.SelectedItem.ToString())
                    Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion)
                    preview.AplicarFiltroIsometrico(dv, filtroIsometrico, actualizandoFiltroIsometrico)
                End Sub

            AddHandler cmbFiltroIsometrico.TextChanged,
                Sub()
                    ' Typing filters on the trimmed text, so the filter follows partial input as
                    ' it is entered. Picking an item also changes Text, so both handlers can run
                    ' for one choice.
                    Dim filtroIsometrico As String = cmbFiltroIsometrico.Text.Trim()
                    Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion)
                    preview.AplicarFiltroIsometrico(dv, filtroIsometrico, actualizandoFiltroIsometrico)
                End Sub

            AddHandler dgvPreview.CellValueChanged,
                Sub(sender2 As Object, e2 As DataGridViewCellEventArgs)
                    ' Header cells and negative indexes are ignored, and so are changes raised
                    ' while the isometric filter is being updated.
                    If actualizandoFiltroIsometrico OrElse e2.RowIndex < 0 OrElse e2.ColumnIndex < 0 Then
                        Return
                    End If

                    Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion)
                    ' The grid row index is used as an index into dv, the view the grid is bound
                    ' to. Each accepted edit is then written to memory straight away.
                    preview.SincronizarFilaEnDesglose(dv, e2.RowIndex)
                    preview.GuardarEstadoGridEnMemoria(dv, datosMemoria, idsMemoria, False)
                    actualizarTextoSeleccion()
                End Sub

            AddHandler btnGuardarMemoria.Click,
                Sub()
                    ' This constructor also receives the Generar and Reset buttons, which the edit
                    ' handler does not pass.
                    Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion, btnGenerar, btnReset)
                    preview.GuardarEstadoGridEnMemoria(dv, datosMemoria, idsMemoria, False)
                End Sub

            AddHandler btnGenerar.Click,
                Sub()
                    Dim preview As New Mando.PreviewConsultaPendientesSoldar(Me, titulo, datosPreview, idsMemoria, lblTextoSeleccion, btnGenerar, btnReset)
                    ' Generar saves the grid first and then refuses to close while memory is
                    ' empty.
                    preview.GuardarEstadoGridEnMemoria(dv, datosMemoria, idsMemoria, False)

                    If datosMemoria Is Nothing OrElse datosMemoria.Rows.Count = 0 Then
                        MsgBox("No hay uniones guardadas en memoria.")
                        Return
                    End If

                    ' Setting DialogResult to OK is what makes ShowDialog return OK, so the method
                    ' reports success.
                    formularioPrevio.DialogResult = DialogResult.OK
                    formularioPrevio.Close()
                End Sub

            AddHandler btnReset.Click,
                Sub()
                    ' Reset empties memory and its id set, but leaves the seleccionar values in
                    ' datosPreview as they are.
                    datosMemoria.Clear()
                    idsMemoria.Clear()
                    dgvPreview.Refresh()
                    actualizarTextoSeleccion()
                End Sub

            AddHandler btnAbrirModoLote.Click,
                Sub()
                    ' Passes memory as it stands, without saving the grid first. Each committed
                    ' cell edit has already saved it.
                    AbrirDesgloseProduccionModoLote(datosMemoria)
                End Sub

            panelBotones.Controls.Add(lblTextoSeleccion)
            panelBotones.Controls.Add(lblIsometrico)
            panelBotones.Controls.Add(cmbFiltroIsometrico)
            panelBotones.Controls.Add(lblScroll)
            panelBotones.Controls.Add(lblAncho)
            panelBotones.Controls.Add(btnGuardarMemoria)
            panelBotones.Controls.Add(btnGenerar)
            panelBotones.Controls.Add(btnReset)
            panelBotones.Controls.Add(btnAbrirModoLote)
            AnadirBotonesExportacionPreview(panelBotones, formularioPrevio, AddressOf ExportarVistaPreviaConsultaPendientesSoldar)

            layoutPrincipal.Controls.Add(panelBotones, 0, 0)
            layoutPrincipal.Controls.Add(dgvPreview, 0, 1)
            formularioPrevio.Controls.Add(layoutPrincipal)
            ' Registered before ShowDialog so that it applies when this dialog closes.
            DesvincularGridPreviewAlCerrar(formularioPrevio, dgvPreview)

            actualizarTextoSeleccion()

            ' Blocks until the dialog closes, with this form as its owner.
            guardadoExitoso = (formularioPrevio.ShowDialog(Me) = DialogResult.OK)
        End Using

        ' Runs after the Using block has disposed the dialog. The copy loses seleccionar so the
        ' caller gets the query's own columns.
        Dim datosGuardados As DataTable = datosMemoria.Copy()
        If datosGuardados.Columns.Contains("seleccionar") Then
            datosGuardados.Columns.Remove("seleccionar")
        End If

        Return Tuple.Create(datosGuardados, guardadoExitoso)
    End Function

    ''' <summary>
    ''' Reads id_union from the memory rows and keeps each positive id once, in first-seen order. It
    ''' then returns only the ids the database still shows as unwelded. For example, values "12",
    ''' "12", "x", "0", "30" give the candidates 12 and 30. A table without an id_union column, or
    ''' with no usable ids, returns an empty list without querying.
    ''' </summary>
    Private Function FiltrarUnionesLotePendientesSoldadura(dtMemoria As DataTable) As List(Of Integer)
        Dim ids As New List(Of Integer)()

        If dtMemoria Is Nothing OrElse dtMemoria.Columns.Contains("id_union") = False Then
            Return ids
        End If

        For Each fila As DataRow In dtMemoria.Rows
            If fila Is Nothing OrElse fila.IsNull("id_union") Then
                Continue For
            End If

            Dim idUnion As Integer = 0
            ' A value that fails to parse leaves idUnion at 0, so the check below skips it.
            Integer.TryParse(Convert.ToString(fila("id_union"), CultureInfo.InvariantCulture), idUnion)

            If idUnion > 0 AndAlso ids.Contains(idUnion) = False Then
                ids.Add(idUnion)
            End If
        Next

        If ids.Count = 0 Then
            Return ids
        End If

        Dim funciones As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' The IN list is built from parsed Integers, so it holds only digits and commas.
        Dim listaIds As String = String.Join(",", ids)

        ' An id counts as unwelded when it has no production row, a NULL date, the zero date, or a
        ' year below 2. Unlike the main query, this check does not look at f_anular or the asunto.
        Dim sqlValidacion As String =
            "SELECT u.id_union " &
            "FROM gstpr_wm_uniones u " &
            "LEFT JOIN gstpr_wm_datos_produccion_union p " &
            "ON p.id_union = u.id_union " &
            "AND p.f_eliminar IS NULL " &
            "WHERE u.f_eliminar IS NULL " &
            "AND u.id_union IN (" & listaIds & ") " &
            "AND (p.fecha_soldado IS NULL OR p.fecha_soldado = '0000-00-00' OR YEAR(p.fecha_soldado) < 2)"

        ' With no ORDER BY, the result order comes from the database and may differ from the
        ' memory order.
        Dim dtValidacion As DataTable = funciones.Consulta_datatable(sqlValidacion)
        Dim idsValidados As New List(Of Integer)()

        For Each filaValidacion As DataRow In dtValidacion.Rows
            If filaValidacion Is Nothing OrElse filaValidacion.IsNull("id_union") Then
                Continue For
            End If

            idsValidados.Add(Convert.ToInt32(filaValidacion("id_union"), CultureInfo.InvariantCulture))
        Next

        Return idsValidados
    End Function

    ''' <summary>
    ''' Checks permission for the breakdown form before anything else, and stops when it is not
    ''' granted.
    ''' </summary>
    Private Sub AbrirDesgloseProduccionModoLote(dtMemoria As DataTable)
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_desgloseproduccioninversiones", Me) Then
            Return
        End If

        Dim idsFiltrados As List(Of Integer) = FiltrarUnionesLotePendientesSoldadura(dtMemoria)

        ' The message also covers a batch whose ids are all already welded, not just an empty one.
        If idsFiltrados.Count = 0 Then
            MsgBox("No quedan uniones pendientes de soldadura en el lote.")
            Return
        End If

        Dim funciones As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim nombreFormularioDesglose As String = "DesgloseProduccionInversiones"

        ' With a breakdown already open, the user has to confirm the replacement, and any answer
        ' other than Yes leaves everything unchanged.
        If funciones.existe_formulario_abierto(nombreFormularioDesglose) Then
            Dim respuesta As MsgBoxResult = MsgBox(
            "Hay un desglose abierto." & vbCrLf &
            "¿Sustituir el lote actual por el nuevo de consulta 3?",
            vbQuestion + vbYesNo,
            "Modo lote consulta 3")

            If respuesta <> MsgBoxResult.Yes Then
                Return
            End If

            For Each formulario As Form In Application.OpenForms
                If String.Equals(formulario.Name, nombreFormularioDesglose, StringComparison.OrdinalIgnoreCase) Then
                    formulario.Close()
                    ' Closing a form removes it from Application.OpenForms, so leaving the loop
                    ' here avoids enumerating a collection that has changed. Only the first form
                    ' with that name is closed.
                    Exit For
                End If
            Next
        End If

        ' The new breakdown receives the session values, the batch flag, the validated ids and
        ' this form as its caller. It is opened modeless.
        Dim desglose As New DesgloseProduccionInversiones()
        desglose._asunto = _asunto
        desglose._auth_id = _auth_id
        desglose._id_cliente = _id_cliente
        desglose._permisos = _permisos
        desglose._permisos_cptcn = _permisos_cptcn
        desglose.ModoLoteConsulta3 = True
        desglose.LoteIdsUnion = idsFiltrados
        desglose.formllamador = Me
        desglose.Show()
    End Sub

    ''' <summary>
    ''' Returns the distinct non-blank isometric codes, compared ignoring case so the first spelling
    ''' seen is kept, and sorted ignoring case. Missing input, no rows or no cod_isometrico column
    ''' give an empty list.
    ''' </summary>
    Private Function ObtenerCodigosIsometricosDesdeDataTable(datos As DataTable) As List(Of String)
        Dim codigos As New List(Of String)()

        If datos Is Nothing OrElse datos.Rows.Count = 0 OrElse datos.Columns.Contains("cod_isometrico") = False Then
            Return codigos
        End If

        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each fila As DataRow In datos.Rows
            If fila Is Nothing OrElse fila.IsNull("cod_isometrico") Then
                Continue For
            End If

            Dim codigo As String = Convert.ToString(fila("cod_isometrico"), CultureInfo.InvariantCulture)

            If String.IsNullOrWhiteSpace(codigo) = False AndAlso vistos.Add(codigo) Then
                codigos.Add(codigo)
            End If
        Next

        codigos.Sort(StringComparer.OrdinalIgnoreCase)
        Return codigos
    End Function

    ''' <summary>
    ''' Sums the diametro column and returns 0 when the table is empty or lacks that column. Each
    ''' non-blank cell is parsed with the invariant culture, then with commas swapped for dots, then
    ''' with the current culture. A cell that fails all three adds nothing. For example, "2.5" and
    ''' "4" give 6.5.
    ''' </summary>
    Private Shared Function CalcularTotalPulgadasCentesimales(datos As DataTable) As Decimal
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Return 0D
        If datos.Columns.Contains("diametro") = False Then Return 0D

        Dim total As Decimal = 0D
        For Each fila As DataRow In datos.Rows
            If fila Is Nothing OrElse fila.IsNull("diametro") Then Continue For

            Dim texto As String = Convert.ToString(fila("diametro"), CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(texto) Then Continue For

            Dim valor As Decimal
            Dim limpio As String = texto.Trim()

            If Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
                total += valor
            ElseIf Decimal.TryParse(limpio.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
                total += valor
            ElseIf Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.CurrentCulture, valor) Then
                total += valor
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Uses the same three-step parsing as the diameter total, for any column given by name. A
    ''' blank name or a missing column returns 0.
    ''' </summary>
    Private Shared Function CalcularTotalColumnaDecimal(datos As DataTable, nombreColumna As String) As Decimal
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Return 0D
        If String.IsNullOrWhiteSpace(nombreColumna) OrElse datos.Columns.Contains(nombreColumna) = False Then Return 0D

        Dim total As Decimal = 0D
        For Each fila As DataRow In datos.Rows
            If fila Is Nothing OrElse fila.IsNull(nombreColumna) Then Continue For

            Dim texto As String = Convert.ToString(fila(nombreColumna), CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(texto) Then Continue For

            Dim valor As Decimal
            Dim limpio As String = texto.Trim()

            If Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
                total += valor
            ElseIf Decimal.TryParse(limpio.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
                total += valor
            ElseIf Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.CurrentCulture, valor) Then
                total += valor
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Reads one cell with the same three parsing attempts as the totals, returning the first that
    ''' succeeds. A missing row, a blank column name, a NULL or blank cell, or text that parses no
    ''' way all give 0.
    ''' </summary>
    Private Shared Function LeerDecimalCelda(r As DataRow, nombreColumna As String) As Decimal
        If r Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) OrElse r.IsNull(nombreColumna) Then
            Return 0D
        End If

        Dim texto As String = Convert.ToString(r(nombreColumna), CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(texto) Then
            Return 0D
        End If

        Dim valor As Decimal
        Dim limpio As String = texto.Trim()

        If Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
            Return valor
        End If

        If Decimal.TryParse(limpio.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, valor) Then
            Return valor
        End If

        If Decimal.TryParse(limpio, NumberStyles.Any, CultureInfo.CurrentCulture, valor) Then
            Return valor
        End If

        Return 0D
    End Function
End Class
