' Lists the configured joints of one asunto in the main grid and the deleted joints in a second
' grid, and lets the user reorder, mark chains revised and restore deleted joints. Consultar turns
' the filter controls into a filter object, gets the SQL from PorcentajeEndConfigUnionesConsultas,
' runs it through Funciones and binds the result to dgv, then reloads the deleted list for the
' same asunto and iso. The binding-complete and cell-formatting handlers hide the id_ columns,
' rename headers, draw sin_orden as a dot and colour cod_union by familia_prod. Each action reads
' ids from the current row, runs one statement, then refreshes through Consultar, and most
' reselect the joint with SeleccionarIdUnion. State shared across calls includes _consultando,
' which blocks re-entry, and _idIsoFiltro and _idUnionFiltro, which keep the resolved filter ids.
Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits System.Windows.Forms.Form

    Private Sub Consultar()
        ' _consultando is set before the query and cleared on both the success path and the error
        ' path, so a second click or a nested call during a query returns at once.
        If _consultando Then Return
        If _Asunto <= 0 Then
            lblEstado.Text = "Seleccione un asunto válido"
            Return
        End If

        ' Typed iso text is resolved to an id only when no id is held yet, and the result is
        ' stored in _idIsoFiltro, so later calls reuse it rather than resolving it again. The
        ' union catalog is loaded for that iso only while it is still empty.
        If _idIsoFiltro <= 0 AndAlso tbIso IsNot Nothing Then
            _idIsoFiltro = BuscadorListaColumna.IdDesdeTexto(tbIso.Text, _funcionesUi, "")
            If _idIsoFiltro > 0 AndAlso _catalogoUnion.Count = 0 Then
                CargarCatalogoUniones(_idIsoFiltro)
            End If
        End If

        ' Union text is resolved the same way and kept in _idUnionFiltro, but no catalog load
        ' follows.
        If _idUnionFiltro <= 0 AndAlso tbUnion IsNot Nothing Then
            _idUnionFiltro = BuscadorListaColumna.IdDesdeTexto(tbUnion.Text, _funcionesUi, "")
        End If

        _consultando = True
        btConsultar.Enabled = False
        lblEstado.Text = "Consultando…"

        ' TextoIso is sent empty once an iso id is known, so the query filters by id alone;
        ' TextoUnion is always sent, even when IdUnion is set. A checkbox that does not exist
        ' counts as unchecked.
        Dim filtro As New PorcentajeEndConfigUnionesConsultas.FiltroConfigUniones With {
            .IdAsunto = _Asunto,
            .CampoTaller = CampoTallerSeleccionado(),
            .IdIsometrico = _idIsoFiltro,
            .TextoIso = If(_idIsoFiltro > 0, "", If(tbIso Is Nothing, "", tbIso.Text)),
            .IdUnion = _idUnionFiltro,
            .TextoUnion = If(tbUnion Is Nothing, "", tbUnion.Text),
            .SoloIncompletos = chkIncompletos IsNot Nothing AndAlso chkIncompletos.Checked,
            .SoloSinOrden = chkSinOrden IsNot Nothing AndAlso chkSinOrden.Checked,
            .IdMotivoNuevaUnion = IdMotivoNuevaUnionSeleccionado()
        }
        Dim sql = PorcentajeEndConfigUnionesConsultas.SqlListado(filtro)

        ' Each query gets a new Funciones built from the asunto, auth and client ids instead of
        ' reusing _funcionesUi.
        Dim fun As New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente))
        Dim tabla As DataTable = Nothing
        Try
            tabla = fun.Consulta_datatable(sql)
        Catch ex As Exception
            ' On failure the previous table stays bound, the guard and the button are restored so
            ' the user can retry, and the deleted-joints grid is not reloaded.
            lblEstado.Text = "Error: " & ex.Message
            _consultando = False
            btConsultar.Enabled = True
            Return
        End Try

        dgv.DataSource = tabla
        ' A Nothing table counts as zero rows, so the count label and the status text still get a
        ' number.
        Dim filas = If(tabla Is Nothing, 0, tabla.Rows.Count)
        lblConteo.Text = "Filas: " & filas.ToString(Globalization.CultureInfo.InvariantCulture)

        ' Example: IdIsometrico 12, IdUnion 0, CodUnionBuscador "A3" and motive 0 give " · ISO#12
        ' · cod «A3»". The code text appears only when there is no union id.
        Dim extra = ""
        If filtro.IdIsometrico > 0 Then
            extra &= " · ISO#" & filtro.IdIsometrico.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        If filtro.IdUnion > 0 Then
            extra &= " · unión#" & filtro.IdUnion.ToString(Globalization.CultureInfo.InvariantCulture)
        ElseIf Not String.IsNullOrWhiteSpace(CodUnionBuscador) Then
            extra &= " · cod «" & CodUnionBuscador & "»"
        End If
        If filtro.IdMotivoNuevaUnion > 0 Then
            extra &= " · motivo#" & filtro.IdMotivoNuevaUnion.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        ' Example with asunto 7, 40 rows and only incompletos checked: "Asunto 7 · 40 filas ·
        ' incompletos" followed by the extra text built above.
        lblEstado.Text = "Asunto " & _Asunto.ToString(Globalization.CultureInfo.InvariantCulture) &
            " · " & filas.ToString(Globalization.CultureInfo.InvariantCulture) & " filas" &
            If(filtro.SoloIncompletos, " · incompletos", "") &
            If(filtro.SoloSinOrden, " · sin orden", "") &
            extra

        _consultando = False
        btConsultar.Enabled = True
        ' Runs only after a successful query, so the deleted list follows the iso that the main
        ' grid now uses.
        CargarUnionesEliminadas()
    End Sub

    ''' <summary>
    ''' Lists deleted joints for the asunto, narrowed to one iso when one is known. The iso resolved
    ''' here stays local and is not written back to _idIsoFiltro. Errors are shown only in the meta
    ''' label, so a failure here leaves the main grid untouched.
    ''' </summary>
    Private Sub CargarUnionesEliminadas()
        If dgvEliminadas Is Nothing OrElse _Asunto <= 0 Then Return
        Dim idIso As Integer = _idIsoFiltro
        If idIso <= 0 AndAlso tbIso IsNot Nothing Then
            idIso = BuscadorListaColumna.IdDesdeTexto(tbIso.Text, _funcionesUi, "")
        End If
        Try
            Dim sql = PorcentajeEndConfigUnionesConsultas.SqlUnionesEliminadas(_Asunto, idIso)
            ' Reuses _funcionesUi when it is set and otherwise builds a new Funciones.
            Dim fun = If(_funcionesUi, New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente)))
            Dim dtEl = fun.Consulta_datatable(sql)
            dgvEliminadas.DataSource = dtEl
            ' id_union is hidden but kept, because OnRestaurarEliminada reads it from the current
            ' row.
            If dgvEliminadas.Columns.Contains("id_union") Then dgvEliminadas.Columns("id_union").Visible = False
            If dgvEliminadas.Columns.Contains("cod_isometrico") Then dgvEliminadas.Columns("cod_isometrico").HeaderText = "ISO"
            If dgvEliminadas.Columns.Contains("cod_union") Then dgvEliminadas.Columns("cod_union").HeaderText = "Unión"
            If dgvEliminadas.Columns.Contains("tipo_union") Then dgvEliminadas.Columns("tipo_union").HeaderText = "TU"
            If dgvEliminadas.Columns.Contains("f_eliminar") Then dgvEliminadas.Columns("f_eliminar").HeaderText = "Eliminada"
            If dgvEliminadas.Columns.Contains("e_eliminar") Then dgvEliminadas.Columns("e_eliminar").HeaderText = "Por"
            If dgvEliminadas.Columns.Contains("n_hist") Then
                dgvEliminadas.Columns("n_hist").HeaderText = "Hist"
                dgvEliminadas.Columns("n_hist").ToolTipText = "Eventos en DodoM_wm_union_baja_hist (eliminar/restaurar)"
            End If
            ' Example: 5 rows with iso 12 give "5 eliminada(s) · ISO#12"; with no iso the label
            ' reads "5 eliminada(s) · asunto".
            Dim extraMeta = If(idIso > 0, " · ISO#" & idIso.ToString(Globalization.CultureInfo.InvariantCulture), " · asunto")
            If lblEliminadasMeta IsNot Nothing Then
                lblEliminadasMeta.Text = If(dtEl Is Nothing, 0, dtEl.Rows.Count).ToString(Globalization.CultureInfo.InvariantCulture) & " eliminada(s)" & extraMeta
            End If
        Catch ex As Exception
            If lblEliminadasMeta IsNot Nothing Then
                lblEliminadasMeta.Text = "Error eliminadas: " & ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Restores the deleted joint in the current row. It checks the row, parses its id, asks for
    ''' confirmation, records a history event, runs the restore update, gives back the last retired
    ''' active state, then refreshes the grids and reselects the joint.
    ''' </summary>
    Private Sub OnRestaurarEliminada(sender As Object, e As EventArgs)
        If dgvEliminadas Is Nothing OrElse dgvEliminadas.CurrentRow Is Nothing OrElse dgvEliminadas.CurrentRow.IsNewRow Then
            MessageBox.Show(Me, "Seleccione una unión eliminada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' With no id_union column the handler returns without any message.
        If Not dgvEliminadas.Columns.Contains("id_union") Then Return
        Dim idv = dgvEliminadas.CurrentRow.Cells("id_union").Value
        Dim idUnion As Integer
        If idv Is Nothing OrElse IsDBNull(idv) OrElse
           Not Integer.TryParse(Convert.ToString(idv, Globalization.CultureInfo.InvariantCulture), idUnion) OrElse
           idUnion <= 0 Then
            MessageBox.Show(Me, "Fila sin id_union.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cod = ""
        If dgvEliminadas.Columns.Contains("cod_union") Then
            Dim u = dgvEliminadas.CurrentRow.Cells("cod_union").Value
            If u IsNot Nothing AndAlso Not IsDBNull(u) Then cod = Convert.ToString(u)
        End If
        ' Example: code "U-4" and id 88 give "¿Restaurar la unión «U-4» (id 88)?"; an empty code
        ' drops the «…» part.
        Dim msg = "¿Restaurar la unión" & If(cod.Length > 0, " «" & cod & "»", "") & " (id " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & ")?"
        If MessageBox.Show(Me, msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Dim fun As New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente))
            ' The history event is written before the restore update. All three steps share one
            ' Funciones and one Try, so an exception in any step skips the ones after it and skips
            ' the refresh.
            WmUnionBajaHist.Registrar(fun, idUnion, _Auth_id, "RESTAURAR", "config_uniones")
            fun.ejecutar_update(PorcentajeEndConfigUnionesConsultas.SqlRestaurarUnion(idUnion, _Auth_id))
            ' The active state retired last (by «Eliminar unión…») is given back.
            Dim dtPrevio = fun.Consulta_datatable_p("SELECT id_estado_activo FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NOT NULL AND id_union = @id ORDER BY id_estado_union DESC LIMIT 1", New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id", idUnion)})
            ' The state is added only when a retired row exists and its id_estado_activo is not
            ' null. The stored value is passed as it is, with the fixed arguments 3 and -1 shown
            ' here.
            If dtPrevio.Rows.Count > 0 AndAlso Not IsDBNull(dtPrevio.Rows(0)(0)) Then fun.wm_anadir_estado(3, idUnion, dtPrevio.Rows(0)(0), -1, -1, -1)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al restaurar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The reselect finds the joint only if the current filters still include it after the
        ' refresh.
        Consultar()
        SeleccionarIdUnion(idUnion)
    End Sub

    ''' <summary>
    ''' Runs after each rebind. Every column whose name starts with id_ (in any case) and
    ''' familia_prod is hidden but kept in the grid, because the row helpers read the ids and
    ''' OnGridCellFormatting reads the family. Headers are renamed only for the columns the query
    ''' returned.
    ''' </summary>
    Private Sub OnGridDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        If dgv Is Nothing Then Return

        For Each col As DataGridViewColumn In dgv.Columns
            Dim n = col.Name
            If n.StartsWith("id_", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(n, "familia_prod", StringComparison.OrdinalIgnoreCase) Then
                col.Visible = False
            End If
        Next

        If dgv.Columns.Contains("orden") Then dgv.Columns("orden").HeaderText = "#"
        If dgv.Columns.Contains("id_cadena") Then dgv.Columns("id_cadena").HeaderText = "Cad."
        If dgv.Columns.Contains("sentido") Then dgv.Columns("sentido").HeaderText = "Sent."
        If dgv.Columns.Contains("cadena_revisada") Then dgv.Columns("cadena_revisada").HeaderText = "Rev."
        If dgv.Columns.Contains("cod_isometrico") Then dgv.Columns("cod_isometrico").HeaderText = "ISO"
        If dgv.Columns.Contains("cod_union") Then
            dgv.Columns("cod_union").HeaderText = "Unión"
            ' The bold font is also applied per cell in OnGridCellFormatting, so the style holds
            ' even where a cell style overrides the column default.
            dgv.Columns("cod_union").DefaultCellStyle.Font = _fontUnionNegrita
        End If
        If dgv.Columns.Contains("tipo_union") Then dgv.Columns("tipo_union").HeaderText = "TU"
        If dgv.Columns.Contains("ubicacion") Then dgv.Columns("ubicacion").HeaderText = "Zona"
        If dgv.Columns.Contains("diametro") Then dgv.Columns("diametro").HeaderText = "Ø"
        If dgv.Columns.Contains("schedule") Then dgv.Columns("schedule").HeaderText = "Sch"
        If dgv.Columns.Contains("rating") Then dgv.Columns("rating").HeaderText = "Rating"
        If dgv.Columns.Contains("material") Then dgv.Columns("material").HeaderText = "Material"
        If dgv.Columns.Contains("especificacion") Then dgv.Columns("especificacion").HeaderText = "Espec."
        If dgv.Columns.Contains("unidad_medida") Then dgv.Columns("unidad_medida").HeaderText = "UM"
        If dgv.Columns.Contains("peso") Then dgv.Columns("peso").HeaderText = "Peso"
        If dgv.Columns.Contains("tie_in") Then dgv.Columns("tie_in").HeaderText = "Tie-in"
        If dgv.Columns.Contains("spool") Then dgv.Columns("spool").HeaderText = "Spool"
        If dgv.Columns.Contains("circuito") Then dgv.Columns("circuito").HeaderText = "Circuito"
        If dgv.Columns.Contains("union_critica") Then dgv.Columns("union_critica").HeaderText = "Crítica"
        If dgv.Columns.Contains("tipo_conexion") Then dgv.Columns("tipo_conexion").HeaderText = "Conex."
        If dgv.Columns.Contains("num_pernos") Then dgv.Columns("num_pernos").HeaderText = "Pernos"
        If dgv.Columns.Contains("motivo_nueva") Then
            dgv.Columns("motivo_nueva").HeaderText = "Motivo NU"
            dgv.Columns("motivo_nueva").ToolTipText = "Motivo genérico de nueva unión (gstpr_wm_datos_uniones_cortadas)"
        End If
        If dgv.Columns.Contains("circuito_override") Then dgv.Columns("circuito_override").Visible = False
        ' The column is kept narrow and centred because OnGridCellFormatting replaces its value
        ' with a single dot.
        If dgv.Columns.Contains("sin_orden") Then
            Dim cSo = dgv.Columns("sin_orden")
            cSo.HeaderText = "S/O"
            cSo.ToolTipText = "Sin orden: la unión no está en la cadena (DodoM_wm_union_cadena). 1 = falta ordenar."
            cSo.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            cSo.Width = 36
        End If
    End Sub

    ''' <summary>
    ''' Runs for each cell as it is painted. It changes only the sin_orden and cod_union columns and
    ''' ignores header cells (a negative index).
    ''' </summary>
    Private Sub OnGridCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim col = dgv.Columns(e.ColumnIndex)
        If col Is Nothing Then Return

        If String.Equals(col.Name, "sin_orden", StringComparison.OrdinalIgnoreCase) Then
            Dim v = e.Value
            Dim flag As Boolean = False
            ' Example: 1 or "1" parses as a nonzero integer and shows "●"; 0 shows nothing; "True"
            ' fails the integer parse and goes through Convert.ToBoolean; null or DBNull shows
            ' nothing.
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim tmp = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                Dim i As Integer
                If Integer.TryParse(tmp, i) Then
                    flag = (i <> 0)
                Else
                    flag = Convert.ToBoolean(v)
                End If
            End If
            e.Value = If(flag, "●", "")
            e.FormattingApplied = True
            Return
        End If

        ' cod_union is always bold. Its colour is set only when familia_prod is in the grid:
        ' "Bridada" and "Soporte" (in any case) get their own colours, and any other value,
        ' including empty, gets the welded colour.
        If String.Equals(col.Name, "cod_union", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.Font = _fontUnionNegrita
            If dgv.Columns.Contains("familia_prod") Then
                Dim row = dgv.Rows(e.RowIndex)
                If row Is Nothing OrElse row.IsNewRow Then Return
                Dim fam = Convert.ToString(row.Cells("familia_prod").Value)
                If String.Equals(fam, "Bridada", StringComparison.OrdinalIgnoreCase) Then
                    e.CellStyle.ForeColor = ColorUnionBridada
                ElseIf String.Equals(fam, "Soporte", StringComparison.OrdinalIgnoreCase) Then
                    e.CellStyle.ForeColor = ColorUnionSoporte
                Else
                    e.CellStyle.ForeColor = ColorUnionSoldada
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 for no current row, the new row, a missing column, null or a non-integer value.
    ''' Callers treat any value of 0 or less as "nothing selected".
    ''' </summary>
    Private Function IdUnionSeleccionadaGrid() As Integer
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.IsNewRow Then Return 0
        If Not dgv.Columns.Contains("id_union") Then Return 0
        Dim v = dgv.CurrentRow.Cells("id_union").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Dim i As Integer
        If Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) Then Return i
        Return 0
    End Function

    ''' <summary>
    ''' Uses the same 0 fallback as IdUnionSeleccionadaGrid, but does not exclude the new row
    ''' itself.
    ''' </summary>
    Private Function IdIsometricoSeleccionadoGrid() As Integer
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing Then Return 0
        If Not dgv.Columns.Contains("id_isometrico") Then Return 0
        Dim v = dgv.CurrentRow.Cells("id_isometrico").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Dim i As Integer
        If Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) Then Return i
        Return 0
    End Function

    ''' <summary>
    ''' Falls back to 1, not 0. Example: id_cadena 3 gives 3, while null, 0 or text gives 1, so
    ''' OnMarcarRevisada always sends a positive chain.
    ''' </summary>
    Private Function IdCadenaSeleccionadaGrid() As Integer
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing Then Return 1
        If Not dgv.Columns.Contains("id_cadena") Then Return 1
        Dim v = dgv.CurrentRow.Cells("id_cadena").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 1
        Dim i As Integer
        If Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) AndAlso i > 0 Then Return i
        Return 1
    End Function

    ''' <summary>
    ''' delta goes straight to SqlIntercambiarOrden. Success is read only from the first cell of the
    ''' first result row being 1, and no rows, null or any other number shows the "no neighbour"
    ''' message. The grid is still refreshed after that message, but not after an exception.
    ''' </summary>
    Private Sub MoverOrden(delta As Integer)
        Dim idU = IdUnionSeleccionadaGrid()
        If idU <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión con orden en cadena.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim fun As New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente))
        Try
            Dim chk = fun.Consulta_datatable(PorcentajeEndConfigUnionesConsultas.SqlIntercambiarOrden(idU, delta))
            Dim ok = False
            If chk IsNot Nothing AndAlso chk.Rows.Count > 0 AndAlso
               Not IsDBNull(chk.Rows(0)(0)) Then
                ok = (Convert.ToInt32(chk.Rows(0)(0), Globalization.CultureInfo.InvariantCulture) = 1)
            End If
            If Not ok Then
                MessageBox.Show(Me, "No hay vecino en esa dirección (misma cadena) o la unión no tiene orden.",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al reordenar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Consultar()
        SeleccionarIdUnion(idU)
    End Sub

    ''' <summary>
    ''' Assigns an order to the selected joint through SqlAsignarAlFinal, whose result table is
    ''' discarded. It then refreshes and reselects the joint.
    ''' </summary>
    Private Sub OnAsignarOrden(sender As Object, e As EventArgs)
        Dim idU = IdUnionSeleccionadaGrid()
        If idU <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim fun As New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente))
        Try
            fun.Consulta_datatable(PorcentajeEndConfigUnionesConsultas.SqlAsignarAlFinal(idU, _Auth_id))
        Catch ex As Exception
            MessageBox.Show(Me, "Error al asignar orden: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Consultar()
        SeleccionarIdUnion(idU)
    End Sub

    ''' <summary>
    ''' The iso and the chain both come from the current row, and the chain falls back to 1. After
    ''' the refresh no row is reselected, so the current row is wherever the rebind leaves it.
    ''' </summary>
    Private Sub OnMarcarRevisada(sender As Object, e As EventArgs)
        Dim idIso = IdIsometricoSeleccionadoGrid()
        If idIso <= 0 Then
            MessageBox.Show(Me, "Seleccione una fila de isométrico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim fun As New Funciones(CStr(_Asunto), _Auth_id, CStr(_id_cliente))
        Try
            fun.Consulta_datatable(PorcentajeEndConfigUnionesConsultas.SqlMarcarCadenaRevisada(idIso, IdCadenaSeleccionadaGrid(), _Auth_id))
        Catch ex As Exception
            MessageBox.Show(Me, "Error: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Consultar()
    End Sub

    ''' <summary>
    ''' Scans the rebound rows in order and compares ids by parsing each cell's invariant text. This
    ''' matches any numeric cell type whose text is a plain integer.
    ''' </summary>
    Private Sub SeleccionarIdUnion(idUnion As Integer)
        If dgv Is Nothing OrElse Not dgv.Columns.Contains("id_union") Then Return
        For Each fila As DataGridViewRow In dgv.Rows
            If fila.IsNewRow Then Continue For
            Dim v = fila.Cells("id_union").Value
            Dim i As Integer
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) AndAlso i = idUnion Then
                fila.Selected = True
                ' DataGridView will not accept a hidden cell as CurrentCell, and every id_ column
                ' is hidden on binding, so the first visible column is used. Only the first row
                ' whose id matches is selected; if none matches, the selection stays as the rebind
                ' left it. The first visible column is looked up by display order (Mono's
                ' GetFirstColumn returns Nothing).
                dgv.CurrentCell = fila.Cells(dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(c) c.DisplayIndex).First(Function(c) c.Visible).Index)
                Return
            End If
        Next
    End Sub
End Class
