' Builds and drives the WPS preparation strip of the homologation form: a grid of one WPS's
' combinations, editors for a combination's process, specification, joint type and material, and a
' panel for adding a combination from an isometric/union pair. Catalogs from stored procedures and
' one direct query fill the SelectorLista controls, and the WPS catalog grid fills the WPS fields
' through RellenarCamposWps. Two flags stop handlers from reacting to changes made by code:
' _syncWpsCatEnCurso guards the WPS grid, and _hashEditando guards the combination grid and status
' label. The status label compares the current key with the row loaded from the list and with the
' database state for the selected WPS.
Partial Public Class HomologacionSoldadoresForm
    Inherits Form

    ' ---- Aportante (Fase 1): Preparar WPS ----

    ' Evita que la selección hecha por código en el DataGridView recargue los campos

    ' Aportantes (selectores) para Fase 1

    ''' <summary>Combinaciones del WPS: dgv_wps_hash + columna Datos de combinación.</summary>
    Private Function CrearFranjaCombinaciones() As Control
        Dim panel = CrearGroupBoxSolvirel("gb_prep_hash", "Combinaciones del WPS")
        ' Three side-by-side columns split the width 40/35/25 percent: the combination list, the
        ' combination data, and add-from-union.
        Dim tbl = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(4)}
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))

        ' Columna 1 — Lista de combinaciones del WPS
        dgvHashWps = CrearDgv()
        ' Selecting a grid row copies its key into the four data selectors through
        ' CargarHashEnSelectores, unless _hashEditando is set.
        AddHandler dgvHashWps.SelectionChanged, AddressOf HashSelectionChanged
        Dim gbHashLista = CrearGroupBoxSolvirel("gb_prep_hash_lista", "Combinaciones")
        gbHashLista.Padding = New Padding(4)
        gbHashLista.Controls.Add(dgvHashWps)
        tbl.Controls.Add(gbHashLista, 0, 0)

        ' Columna 2 — Datos de la combinación (selectores espec/tipo_union/material)
        Dim gbHashDatos = CrearGroupBoxSolvirel("gb_prep_hash_datos", "Datos de la combinación")
        gbHashDatos.Padding = New Padding(4)
        Dim tblDatos = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4, .Padding = New Padding(2)}
        tblDatos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tblDatos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' The two percentage rows hold the four selectors as a 2x2 grid, and the fixed 40 and 36
        ' pixel rows hold the status label and the button row.
        tblDatos.RowStyles.Add(New RowStyle(SizeType.Percent, 42))
        tblDatos.RowStyles.Add(New RowStyle(SizeType.Percent, 42))
        tblDatos.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        tblDatos.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))

        ' Selectores: proceso, especificación, tipo_unión, material
        selHashProceso = New SelectorLista("Proceso", "SMAW / GTAW / Ambos…",
            "procesos", False, 0, True, True)
        selHashEspec = New SelectorLista("Especificación", "Escriba parte… (vacío = todas)",
            "especificaciones", False, 0, True, True)
        selHashTipo = New SelectorLista("Tipo unión", "Escriba parte… (vacío = todos)",
            "tipos", False, 0, True, True)
        selHashMaterial = New SelectorLista("Material", "Escriba parte… (vacío = todos)",
            "materiales", False, 0, True, True)
        ' A change in any of the four selectors re-evaluates the status label, and each
        ' re-evaluation queries the database for the selected WPS.
        AddHandler selHashProceso.SeleccionCambiada, AddressOf ActualizarEstadoHashDatos
        AddHandler selHashEspec.SeleccionCambiada, AddressOf ActualizarEstadoHashDatos
        AddHandler selHashTipo.SeleccionCambiada, AddressOf ActualizarEstadoHashDatos
        AddHandler selHashMaterial.SeleccionCambiada, AddressOf ActualizarEstadoHashDatos

        tblDatos.Controls.Add(selHashProceso.Contenedor, 0, 0)
        tblDatos.Controls.Add(selHashEspec.Contenedor, 1, 0)
        tblDatos.Controls.Add(selHashTipo.Contenedor, 0, 1)
        tblDatos.Controls.Add(selHashMaterial.Contenedor, 1, 1)

        lblEstadoHashDatos = New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = SolvirelUi.TextoMuted, .AutoEllipsis = True,
            .Text = "Elija proceso (espec/tipo/material vacíos = todas)."
        }
        ' The status label and the button row below it each span both columns.
        tblDatos.Controls.Add(lblEstadoHashDatos, 0, 2)
        tblDatos.SetColumnSpan(lblEstadoHashDatos, 2)

        Dim flDatosHash = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        btnHashNuevaInline = CrearBtn("Nueva")
        btnHashGuardarInline = CrearBtn("Guardar")
        btnHashCancelarInline = CrearBtn("Cancelar")
        ' Unlike the other three buttons, Baja is held only in a local variable, so no other
        ' method shown here can reach it.
        Dim btnHashBajaInline = CrearBtn("Baja")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnHashNuevaInline)
        SolvirelUi.EstiloBotonPrimarioCompacto(btnHashGuardarInline)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnHashCancelarInline)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnHashBajaInline)
        AddHandler btnHashNuevaInline.Click, AddressOf HashNuevaInline
        AddHandler btnHashGuardarInline.Click, AddressOf HashGuardarInline
        AddHandler btnHashCancelarInline.Click, AddressOf HashCancelarInline
        AddHandler btnHashBajaInline.Click, AddressOf BajaCombinacionHash
        ' Each button sizes to its text and leaves a 6 pixel gap on its right.
        For Each b As Button In {btnHashNuevaInline, btnHashGuardarInline, btnHashCancelarInline, btnHashBajaInline}
            b.AutoSize = True : b.Margin = New Padding(0, 2, 6, 2)
            flDatosHash.Controls.Add(b)
        Next
        tblDatos.Controls.Add(flDatosHash, 0, 3)
        tblDatos.SetColumnSpan(flDatosHash, 2)

        gbHashDatos.Controls.Add(tblDatos)
        tbl.Controls.Add(gbHashDatos, 1, 0)

        ' Columna 3 — Añadir desde unión
        Dim gbUnion = CrearGroupBoxSolvirel("gb_prep_hash_union", "Añadir desde unión")
        gbUnion.Padding = New Padding(4)
        Dim tblUnion = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(2)}
        ' The isometric and union selectors take 38 percent each, the process row a fixed 28
        ' pixels, and the preview with its buttons the remaining 24 percent.
        tblUnion.RowStyles.Add(New RowStyle(SizeType.Percent, 38))
        tblUnion.RowStyles.Add(New RowStyle(SizeType.Percent, 38))
        tblUnion.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tblUnion.RowStyles.Add(New RowStyle(SizeType.Percent, 24))
        selIsoHash = New SelectorLista("Isométrico", "Escriba parte del isométrico…",
            "isométricos", False, 0, True, True)
        selUnionHash = New SelectorLista("Unión", "Escriba parte de la unión…",
            "uniones", False, 0, True, True)
        ' A change of isometric goes to IsoHashSeleccionCambiada; the union selector's handler is
        ' attached further down, next to the buttons.
        AddHandler selIsoHash.SeleccionCambiada, AddressOf IsoHashSeleccionCambiada
        cboProcDesdeUnion = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        SolvirelUi.EstiloCombo(cboProcDesdeUnion)
        ' The item order fixes the indexes: 0 SMAW, 1 GTAW, 2 GTAW+SMAW, 3 Ambos.
        cboProcDesdeUnion.Items.AddRange(New Object() {"SMAW", "GTAW", "GTAW+SMAW", "Ambos"})
        ' Defaults to GTAW. The index is set before the handler is attached, so this first choice
        ' does not run ActualizarPreviewDesdeUnion.
        cboProcDesdeUnion.SelectedIndex = 1
        AddHandler cboProcDesdeUnion.SelectedIndexChanged, AddressOf ActualizarPreviewDesdeUnion

        Dim tblProcHash = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Margin = New Padding(0)}
        ' A fixed 56 pixel column holds the caption, and the combo takes the rest of the width.
        tblProcHash.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56))
        tblProcHash.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblProcHash.Controls.Add(CrearLabelAsistente("Proceso"), 0, 0)
        tblProcHash.Controls.Add(cboProcDesdeUnion, 1, 0)

        Dim pnlPreviewUnion = New Panel() With {.Dock = DockStyle.Fill}
        lblPreviewDesdeUnion = New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = SolvirelUi.TextoMuted, .AutoEllipsis = True,
            .Text = "Seleccione isométrico y unión."
        }
        Dim flPreviewUnion = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.LeftToRight}
        btnCrearDesdeUnion = CrearBtn("Crear")
        btnCancelarDesdeUnion = CrearBtn("Cancelar")
        SolvirelUi.EstiloBotonPrimarioCompacto(btnCrearDesdeUnion)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnCancelarDesdeUnion)
        AddHandler btnCrearDesdeUnion.Click, AddressOf CrearDesdeUnionInline
        AddHandler btnCancelarDesdeUnion.Click, AddressOf CancelarDesdeUnionInline
        ' A new union choice and a new process choice both refresh the same preview label.
        AddHandler selUnionHash.SeleccionCambiada, AddressOf ActualizarPreviewDesdeUnion
        For Each b As Button In {btnCrearDesdeUnion, btnCancelarDesdeUnion}
            b.AutoSize = True : b.Margin = New Padding(0, 0, 6, 0)
            flPreviewUnion.Controls.Add(b)
        Next
        ' The label is added before the bottom-docked button row, so the button row is docked
        ' first and the Fill label takes the space above it.
        pnlPreviewUnion.Controls.Add(lblPreviewDesdeUnion)
        pnlPreviewUnion.Controls.Add(flPreviewUnion)

        tblUnion.Controls.Add(selIsoHash.Contenedor, 0, 0)
        tblUnion.Controls.Add(selUnionHash.Contenedor, 0, 1)
        tblUnion.Controls.Add(tblProcHash, 0, 2)
        tblUnion.Controls.Add(pnlPreviewUnion, 0, 3)
        gbUnion.Controls.Add(tblUnion)
        tbl.Controls.Add(gbUnion, 2, 0)

        panel.Controls.Add(tbl)
        Return panel

    End Function

    ''' <summary>Carga catálogos en los selectores de Preparar WPS.</summary>
    Private Sub CargarCatalogosPrepararWps()
        ' ======== Aportantes (Fase 1) ========
        Dim dtAportesSoldadura As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_material_base_buscar('')")
        ' Each material base row becomes a filler option, with id_material_base as the id and
        ' material_base as the text; a Nothing table leaves the list empty.
        Dim itemsAportantes As New List(Of SelectorLista.Item)
        If dtAportesSoldadura IsNot Nothing Then
            For Each row As DataRow In dtAportesSoldadura.Rows
                itemsAportantes.Add(New SelectorLista.Item(
                    Convert.ToInt32(row("id_material_base")),
                    Convert.ToString(row("material_base"))))
            Next
        End If
        If selVarilla IsNot Nothing Then selVarilla.Cargar(itemsAportantes)
        ' The electrode selector gets its own list instance, so the two selectors do not share one
        ' collection object, although they share the same Item objects.
        If selElectrodo IsNot Nothing Then selElectrodo.Cargar(New List(Of SelectorLista.Item)(itemsAportantes))

        ' ======== Hash (Fase 3) ========
        ' proceso_soldadura: SMAW / GTAW / GTAW+SMAW / Ambos
        selHashProceso.Cargar(New List(Of SelectorLista.Item) From {
            New SelectorLista.Item(1, "SMAW"),
            New SelectorLista.Item(2, "GTAW"),
            New SelectorLista.Item(3, "GTAW+SMAW"),
            New SelectorLista.Item(4, "Ambos")
        })

        ' Especificación, tipo_unión y material desde sp_homolog_hash_catalogos
        Dim dtHashCats As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_hash_catalogos()")
        ' One catalog call returns every kind of entry. The tipo column routes each row to
        ' specification, joint type or material, and rows with any other tipo are dropped.
        Dim itEsp As New List(Of SelectorLista.Item)
        Dim itTipo As New List(Of SelectorLista.Item)
        Dim itMat As New List(Of SelectorLista.Item)
        If dtHashCats IsNot Nothing Then
            For Each row As DataRow In dtHashCats.Rows
                Dim tipo As String = Convert.ToString(row("tipo"))
                Dim it As New SelectorLista.Item(
                    Convert.ToInt32(row("id")),
                    Convert.ToString(row("codigo")))
                If tipo = "ESPEC" Then itEsp.Add(it)
                If tipo = "TIPO_UNION" Then itTipo.Add(it)
                If tipo = "MATERIAL" Then itMat.Add(it)
            Next
        End If
        ' The selectors are loaded even when the query returned Nothing, in which case they get
        ' empty lists.
        selHashEspec.Cargar(itEsp)
        selHashTipo.Cargar(itTipo)
        selHashMaterial.Cargar(itMat)

        ' Isométrico (todos los activos del asunto)
        Dim sqlIso As String = "SELECT id_isometrico AS id, cod_isometrico AS cod " &
            "FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " &
            _idAsunto.ToString() & " ORDER BY cod_isometrico"
        ' Only isometrics that are not marked deleted and that belong to the current _idAsunto are
        ' offered, sorted by code.
        selIsoHash.Cargar(_funciones.consulta_lista_string(sqlIso))

        ' Unión vacía al inicio
        selUnionHash.Cargar(New List(Of String)())
    End Sub

    ''' <summary>
    ''' Carga el catálogo de wps.
    ''' </summary>
    Private Sub CargarListaWpsCat()
        ' Exits while the catalog grid has not been built yet.
        If dgvWpsCat Is Nothing Then Return
        Dim dtwps As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_wps_buscar('')")
        EnlazarGrid(dgvWpsCat, dtwps)
        ' After binding, id_wps is forced visible whatever the binding left.
        If dgvWpsCat.Columns.Contains("id_wps") Then dgvWpsCat.Columns("id_wps").Visible = True

    End Sub

    Private Sub WpsCatSelectionChanged(sender As Object, e As EventArgs)
        ' Ignored while code is reloading or selecting rows, so only user-driven row changes
        ' refill the WPS fields.
        If _syncWpsCatEnCurso OrElse dgvWpsCat Is Nothing OrElse dgvWpsCat.CurrentRow Is Nothing Then Return
        If Not dgvWpsCat.Columns.Contains("id_wps") Then Return
        Dim idwps As Integer = 0
        Integer.TryParse(Convert.ToString(dgvWpsCat.CurrentRow.Cells("id_wps").Value), idwps)
        ' Empty or non-numeric ids parse to 0 and are ignored, as are negative ids.
        If idwps <= 0 Then Return
        ' These optional columns fall back to empty strings when the bound table lacks them.
        Dim wpsStr As String = If(dgvWpsCat.Columns.Contains("wps"), Convert.ToString(dgvWpsCat.CurrentRow.Cells("wps").Value), "")
        Dim wpsPortugal As String = If(dgvWpsCat.Columns.Contains("wps_portugal"), Convert.ToString(dgvWpsCat.CurrentRow.Cells("wps_portugal").Value), "")
        RellenarCamposWps(idwps.ToString(), wpsStr, wpsPortugal)
    End Sub

    ''' <summary>
    ''' Traslada los aportes de campo (txtAporte*) a los selectores.
    ''' </summary>
    Private Sub AplicarAportesASelectores()
        ' Does nothing until the filler selectors have been created.
        If selVarilla Is Nothing Then Return
        Dim idVara As Integer = 0
        ' The text box holds the "(id) code" form written by SyncAportesDesdeSelectores. The id is
        ' taken through _funciones.id_dato, and any value that is not a positive integer clears
        ' the selector instead.
        Integer.TryParse(_funciones.id_dato(txtAporteVarilla.Text), idVara)
        If idVara > 0 Then
            selVarilla.SeleccionarPorId(idVara)
        Else
            selVarilla.LimpiarSeleccion()
        End If

        Dim idElec As Integer = 0
        Integer.TryParse(_funciones.id_dato(txtAporteElectrodo.Text), idElec)
        If idElec > 0 Then
            selElectrodo.SeleccionarPorId(idElec)
        Else
            selElectrodo.LimpiarSeleccion()
        End If
    End Sub

    ''' <summary>
    ''' Inverse of AplicarAportesASelectores: a selected item with Id 12 and Cod X becomes "(12) X",
    ''' and no selection empties the text box.
    ''' </summary>
    Private Sub SyncAportesDesdeSelectores()
        If selVarilla IsNot Nothing AndAlso selVarilla.Seleccion IsNot Nothing Then
            txtAporteVarilla.Text = "(" & selVarilla.Seleccion.Id.ToString() & ") " & selVarilla.Seleccion.Cod
        Else
            txtAporteVarilla.Text = ""
        End If

        If selElectrodo IsNot Nothing AndAlso selElectrodo.Seleccion IsNot Nothing Then
            txtAporteElectrodo.Text = "(" & selElectrodo.Seleccion.Id.ToString() & ") " & selElectrodo.Seleccion.Cod
        Else
            txtAporteElectrodo.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Fase 1: guarda el catálogo WPS y deja el estado en rejilla sin mensaje extra.
    ''' </summary>
    Private Sub GuardarDatosWpsInline()
        ' The selectors are copied into the text boxes first, so the save runs with the current
        ' filler choices.
        SyncAportesDesdeSelectores()
        If EjecutarGuardarWpsCatalogo(True) Then
            ' The id is read before the grid is reloaded, because rebinding can move the current
            ' row.
            Dim idGuardado As Integer = ObtenerIdWpsCatalogo()
            ' The flag stops WpsCatSelectionChanged from refilling the fields from whatever row
            ' becomes current during rebinding.
            _syncWpsCatEnCurso = True
            CargarListaWpsCat()
            _syncWpsCatEnCurso = False
            ' Reselects the saved WPS; SeleccionarWpsEnGrid raises the same flag itself.
            SeleccionarWpsEnGrid(idGuardado)
        End If
    End Sub

    ''' <summary>
    ''' Fase 1: cancela edición de datos WPS y vuelve al estado de rejilla.
    ''' </summary>
    Private Sub CancelarDatosWpsInline()
        ' The selectors are realigned after the catalog refresh so they show the restored text box
        ' values.
        RefrescarCatalogoWps()
        AplicarAportesASelectores()
    End Sub

    Private Sub SeleccionarWpsEnGrid(idWps As Integer)
        ' A missing grid, a missing id_wps column, or a zero or negative id leaves the selection
        ' unchanged.
        If dgvWpsCat Is Nothing OrElse idWps <= 0 OrElse Not dgvWpsCat.Columns.Contains("id_wps") Then Return
        _syncWpsCatEnCurso = True
        Try
            For Each row As DataGridViewRow In dgvWpsCat.Rows
                ' The placeholder row for new entries has no id and is skipped.
                If row.IsNewRow Then Continue For
                Dim fila As Integer = 0
                Integer.TryParse(Convert.ToString(row.Cells("id_wps").Value), fila)
                If fila = idWps Then
                    row.Selected = True
                    ' CurrentCell must be a visible cell, so the first visible column of the
                    ' matching row is used; setting it also scrolls that row into view.
                    For Each col As DataGridViewColumn In dgvWpsCat.Columns
                        If col.Visible Then
                            dgvWpsCat.CurrentCell = row.Cells(col.Index)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Finally
            ' Reset in Finally, so an exception during selection does not leave the WPS grid
            ' ignoring later user changes.
            _syncWpsCatEnCurso = False
        End Try
    End Sub


    Private Sub HashSelectionChanged(sender As Object, e As EventArgs)
        ' While _hashEditando is set, a row change caused by code does not overwrite selectors
        ' that are being reset.
        If _hashEditando OrElse dgvHashWps Is Nothing OrElse dgvHashWps.CurrentRow Is Nothing Then Return
        CargarHashEnSelectores(dgvHashWps.CurrentRow)
    End Sub

    ''' <summary>Rellena los selectores de Datos de combinación desde la fila.</summary>
    Private Sub CargarHashEnSelectores(row As DataGridViewRow)
        If row Is Nothing Then Return

        ' Convert.ToString turns a DBNull process into an empty string, and
        ' SeleccionarProcesoEnLista leaves an empty process unselected.
        Dim cod As String = Convert.ToString(row.Cells("proceso_soldadura").Value)
        SeleccionarProcesoEnLista(cod)

        Dim idEspec As Integer? = ValorIntNullableCell(row, "id_especificacion")
        Dim idTipo As Integer? = ValorIntNullableCell(row, "id_tipo_union")
        Dim idMat As Integer? = ValorIntNullableCell(row, "id_materiales")

        ' The originals record the loaded row's key. ActualizarEstadoHashDatos uses the fact that
        ' _hashProcesoOrig is set to tell an edit of a listed row from a new combination.
        _hashIdEspecOrig = idEspec : _hashIdTipoOrig = idTipo : _hashIdMatOrig = idMat
        _hashProcesoOrig = cod
        If idEspec.HasValue Then selHashEspec.SeleccionarPorId(idEspec.Value) Else selHashEspec.LimpiarSeleccion()
        If idTipo.HasValue Then selHashTipo.SeleccionarPorId(idTipo.Value) Else selHashTipo.LimpiarSeleccion()
        If idMat.HasValue Then selHashMaterial.SeleccionarPorId(idMat.Value) Else selHashMaterial.LimpiarSeleccion()

        ' Ends any insert mode and refreshes the label once with the complete key.
        _hashEditando = False
        ActualizarEstadoHashDatos()
    End Sub

    Private Sub SeleccionarProcesoEnLista(proc As String)
        ' Starts cleared, so a process matching none of the known codes leaves nothing selected.
        selHashProceso.LimpiarSeleccion()
        If String.IsNullOrWhiteSpace(proc) Then Return
        ' Normalization folds Ambos, SMAW+GTAW and GTAW+SMAW into GTAW+SMAW, so all three select
        ' item 4.
        Dim p As String = NormalizarProcesoHomolog(proc)
        If String.Equals(p, "SMAW", StringComparison.OrdinalIgnoreCase) Then
            selHashProceso.SeleccionarPorId(1)
        ElseIf String.Equals(p, "GTAW", StringComparison.OrdinalIgnoreCase) Then
            selHashProceso.SeleccionarPorId(2)
        ElseIf String.Equals(p, "GTAW+SMAW", StringComparison.OrdinalIgnoreCase) Then
            selHashProceso.SeleccionarPorId(4)
        End If
    End Sub

    Private Function NormalizarProcesoHomolog(proc As String) As String
        ' Nothing is treated as empty, and empty defaults to SMAW, the same default the status
        ' query applies to a NULL stored process.
        Dim p As String = If(proc, "").Trim()
        If p.Length = 0 Then Return "SMAW"
        ' Spaces are removed only for comparison. For example, " smaw + gtaw " gives "GTAW+SMAW",
        ' while an unknown value such as " fcaw " comes back trimmed but keeps its inner spaces
        ' and case.
        Dim compact As String = p.Replace(" ", "")
        If String.Equals(compact, "Ambos", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(compact, "GTAW+SMAW", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(compact, "SMAW+GTAW", StringComparison.OrdinalIgnoreCase) Then
            Return "GTAW+SMAW"
        End If
        If String.Equals(compact, "SMAW", StringComparison.OrdinalIgnoreCase) Then Return "SMAW"
        If String.Equals(compact, "GTAW", StringComparison.OrdinalIgnoreCase) Then Return "GTAW"
        Return p
    End Function

    Private Function ValorIntNullableCell(row As DataGridViewRow, col As String) As Integer?
        ' A missing column, Nothing or DBNull each give Nothing, which means "all" for that part
        ' of the key; a non-numeric value makes Convert.ToInt32 throw.
        If Not row.DataGridView.Columns.Contains(col) Then Return Nothing
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>Nueva combinación: modo alta (Guardar inserta).</summary>
    Private Sub HashNuevaInline()
        ' Every combination belongs to a WPS, so insert mode needs a catalog WPS to be selected
        ' first.
        If ObtenerIdWpsCatalogo() <= 0 Then
            MessageBox.Show("Seleccione un WPS.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The flag silences the status label and the grid handler while the four selectors are
        ' reset. It is cleared before the final refresh so that refresh actually runs.
        _hashEditando = True
        ' Clearing the originals, and _hashProcesoOrig in particular, makes the status treat the
        ' key as new rather than as the listed row.
        _hashIdEspecOrig = Nothing : _hashIdTipoOrig = Nothing : _hashIdMatOrig = Nothing
        _hashProcesoOrig = Nothing
        ' A new combination starts as GTAW (id 2), with specification, joint type and material
        ' empty, meaning all.
        selHashProceso.SeleccionarPorId(2)
        selHashEspec.LimpiarSeleccion()
        selHashTipo.LimpiarSeleccion()
        selHashMaterial.LimpiarSeleccion()
        _hashEditando = False
        ActualizarEstadoHashDatos()
        If lblPieWpsCat IsNot Nothing Then _
            lblPieWpsCat.Text = "Nueva combinación: elija proceso/espec/tipo/material y pulse Guardar. Vacío = todas."
    End Sub

    Private Sub ActualizarEstadoHashDatos(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        ' Skipped during selector resets, because the caller refreshes once afterwards.
        If lblEstadoHashDatos Is Nothing OrElse _hashEditando Then Return
        Dim idWps As Integer = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            lblEstadoHashDatos.ForeColor = SolvirelUi.TextoMuted
            lblEstadoHashDatos.Text = "Seleccione un WPS en el catálogo."
            Return
        End If
        If selHashProceso Is Nothing OrElse selHashProceso.Seleccion Is Nothing Then
            lblEstadoHashDatos.ForeColor = SolvirelUi.TextoMuted
            lblEstadoHashDatos.Text = "Elija proceso (espec/tipo/material vacíos = todas)."
            Return
        End If
        ' A process must be chosen; the other three parts may stay empty and go to the query as
        ' null ids.
        Dim proc As String = NormalizarProcesoHomolog(selHashProceso.Seleccion.Cod)
        Dim idEspec As Integer? = Nothing : Dim idTipo As Integer? = Nothing : Dim idMat As Integer? = Nothing
        If selHashEspec IsNot Nothing AndAlso selHashEspec.Seleccion IsNot Nothing Then idEspec = selHashEspec.Seleccion.Id
        If selHashTipo IsNot Nothing AndAlso selHashTipo.Seleccion IsNot Nothing Then idTipo = selHashTipo.Seleccion.Id
        If selHashMaterial IsNot Nothing AndAlso selHashMaterial.Seleccion IsNot Nothing Then idMat = selHashMaterial.Seleccion.Id

        Dim resumen As String = ResumenClaveHash(proc)
        ' Each id is rendered with the invariant culture, or as the literal NULL, and passed with
        ' the process to ClavesHashDistintas. mismaFila also requires that a row was loaded from
        ' the list.
        Dim mismaFila As Boolean = _hashProcesoOrig IsNot Nothing AndAlso
            Not ClavesHashDistintas(
                (If(idEspec.HasValue, idEspec.Value.ToString(System.Globalization.CultureInfo.InvariantCulture), "NULL")),
                (If(idTipo.HasValue, idTipo.Value.ToString(System.Globalization.CultureInfo.InvariantCulture), "NULL")),
                (If(idMat.HasValue, idMat.Value.ToString(System.Globalization.CultureInfo.InvariantCulture), "NULL")),
                proc)

        ' The database is queried even when mismaFila is true, but mismaFila takes precedence. A
        ' row picked from the list therefore shows as updatable even though it exists as active.
        Dim estadoDb As String = ConsultarEstadoHashEnWps(idWps, proc, idEspec, idTipo, idMat)
        If mismaFila Then
            lblEstadoHashDatos.ForeColor = Color.DarkGreen
            lblEstadoHashDatos.Text = "Seleccionada del listado · " & resumen & " · Guardar actualizará."
        ElseIf estadoDb = "ACTIVA" Then
            lblEstadoHashDatos.ForeColor = Color.DarkOrange
            lblEstadoHashDatos.Text = "Ya existe en este WPS · " & resumen & " · no se puede subir otra igual."
        ElseIf estadoDb = "BAJA" Then
            lblEstadoHashDatos.ForeColor = Color.DarkOrange
            lblEstadoHashDatos.Text = "Existió y está de baja · " & resumen & " · Guardar la reactivará."
        Else
            lblEstadoHashDatos.ForeColor = Color.DarkGreen
            lblEstadoHashDatos.Text = "OK. Lista para crear · " & resumen
        End If
    End Sub

    Private Function ResumenClaveHash(proc As String) As String
        Dim cEspec As String = If(selHashEspec IsNot Nothing AndAlso selHashEspec.Seleccion IsNot Nothing, selHashEspec.Seleccion.Cod, "(Todas)")
        Dim cTipo As String = If(selHashTipo IsNot Nothing AndAlso selHashTipo.Seleccion IsNot Nothing, selHashTipo.Seleccion.Cod, "(Todas)")
        Dim cMat As String = If(selHashMaterial IsNot Nothing AndAlso selHashMaterial.Seleccion IsNot Nothing, selHashMaterial.Seleccion.Cod, "(Todos)")
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} · {1} · {2} · {3}", proc, cEspec, cTipo, cMat)
    End Function

    ''' <summary>ACTIVA/BAJA si existe la clave en el WPS; NUEVA si no.</summary>
    Private Function ConsultarEstadoHashEnWps(idWps As Integer, proc As String, idEspec As Integer?, idTipo As Integer?, idMat As Integer?) As String
        ' Counts the active rows (f_eliminar NULL) and the soft-deleted rows for the exact key.
        ' The id columns use the null-safe <=> comparison so stored NULLs can match, and the
        ' stored process is trimmed, uppercased, stripped of spaces and defaulted to SMAW before
        ' it is compared with proc, whose single quotes are doubled.
        Dim sql As String = "SELECT " &
            "SUM(CASE WHEN c.f_eliminar IS NULL THEN 1 ELSE 0 END) AS n_activa, " &
            "SUM(CASE WHEN c.f_eliminar IS NOT NULL THEN 1 ELSE 0 END) AS n_baja " &
            "FROM DodoM_combinaciones_wps_hash c " &
            "WHERE c.id_wps = " & idWps.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " &
            "AND c.id_especificacion <=> " & SqlIntOpt(idEspec) & " " &
            "AND c.id_tipo_union <=> " & SqlIntOpt(idTipo) & " " &
            "AND c.id_materiales <=> " & SqlIntOpt(idMat) & " " &
            "AND REPLACE(UPPER(TRIM(IFNULL(c.proceso_soldadura, 'SMAW'))), ' ', '') = '" &
            proc.Replace("'", "''") & "'"
        Dim dt As DataTable = _funciones.Consulta_datatable(sql)
        ' A SUM over no matching rows still yields one row with NULL sums; those fail to parse and
        ' stay 0, so the key is reported as NUEVA.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "NUEVA"
        Dim nAct As Integer = 0 : Dim nBaja As Integer = 0
        Integer.TryParse(Convert.ToString(dt.Rows(0)("n_activa")), nAct)
        Integer.TryParse(Convert.ToString(dt.Rows(0)("n_baja")), nBaja)
        ' Active wins over deleted: a key with one active copy and two deleted copies returns
        ' ACTIVA.
        If nAct > 0 Then Return "ACTIVA"
        If nBaja > 0 Then Return "BAJA"
        Return "NUEVA"
    End Function

    ' Catálogos en "Preparar WPS" y "Datos de la combinación"

    ' --- Franja "Añadir desde unión" ---
    ' --- Panel unificado "Preparar WPS" (Combinaciones del WPS) ---

    ' --- Controles de "Añadir desde unión" ---

End Class
