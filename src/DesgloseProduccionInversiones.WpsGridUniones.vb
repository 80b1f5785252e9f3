' Supports the union-progress grid of the production form. It queries the database for WPS
' validation and for the WPS options of each union, and it lets the user pick one WPS when a union
' has several. It also mirrors the union toggle buttons into the grid's selected rows. Buttons
' under gb_uniones whose parent has the Tag "BTT" hold the selection state, with a Tag of 1
' meaning selected; clicking a grid row toggles its button, runs
' acceder_a_contador_uniones_seleccionadas and then reselects the grid rows from all buttons.
' _wpsOpcionesPorUnion, _wpsIdPorUnion and _wpsRequiereSeleccionManualUnion are shared form state,
' read when a WPS cell is clicked and written when the user picks a WPS. The same file resets the
' employee buttons and filters combo boxes bound to a DataTable as the user types.
Imports System.Data.OleDb
Imports DocumentFormat.OpenXml
Imports MySqlConnector
Partial Public Class DesgloseProduccionInversiones
    Inherits Form


    ''' <summary>
    ''' Calls sp_validar_wps_soldador_union with the union id, welder code, weld date and process,
    ''' and always passes NULL as the last argument. The numbers go in through ToString, and the two
    ''' strings are escaped with MySqlHelper.EscapeString. A Nothing date becomes an empty string.
    ''' </summary>
    Private Function ConsultarValidacionWpsUnion(idUnion As Integer, codSoldador As Integer, fechaSoldado As String, proceso As String) As DataTable
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' A Nothing process defaults to GTAW; the value is then trimmed, upper-cased and stripped
        ' of spaces, so " gtaw + smaw" becomes "GTAW+SMAW", the same form
        ' ObtenerProcesoSoldaduraSeleccionado returns.
        Dim procesoNormalizado = (If(proceso, "GTAW")).Trim().ToUpperInvariant().Replace(" ", "")
        Dim consulta = "CALL sp_validar_wps_soldador_union(" & idUnion.ToString() & ", " & codSoldador.ToString() & ", '" & MySqlHelper.EscapeString(If(fechaSoldado, "")) & "', '" & MySqlHelper.EscapeString(procesoNormalizado) & "', NULL)"
        Return ConsultaDt(MyFunciones, consulta)
    End Function


    ''' <summary>
    ''' Returns the given union ids that have at least one production record not marked deleted and
    ''' with a WPS set. An empty or Nothing list returns an empty set without querying, and a
    ''' Nothing result table also gives an empty set.
    ''' </summary>
    Private Function ObtenerIdsUnionConWpsProduccion(idsUnion As List(Of Integer)) As HashSet(Of Integer)
        Dim idsConWps As New HashSet(Of Integer)
        If idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return idsConWps

        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The ids are comma-joined into the IN list, so {4, 7} gives "IN (4,7)".
        Dim consulta = "SELECT DISTINCT id_union FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND wps IS NOT NULL AND id_union IN (" & String.Join(",", idsUnion) & ")"
        Dim dt = ConsultaDt(MyFunciones, consulta)
        If dt Is Nothing Then Return idsConWps

        For Each row As DataRow In dt.Rows
            Dim idUnion As Integer = 0
            ' Values that don't parse as integers, and values of zero or below, are skipped.
            If Integer.TryParse(Convert.ToString(row("id_union")), idUnion) AndAlso idUnion > 0 Then
                idsConWps.Add(idUnion)
            End If
        Next

        Return idsConWps
    End Function

    ''' <summary>
    ''' Turns a comma list of WPS ids into combo items, ordered by ascending id. WPS rows marked
    ''' deleted are left out, so the result can be shorter than the id list. A blank or unparseable
    ''' list returns an empty list without querying.
    ''' </summary>
    Private Function CargarOpcionesWpsDesdeCompatibles(wpsCompatibles As String) As List(Of WpsOpcionItem)
        Dim idsWps = ParsearIdsWpsCompatibles(wpsCompatibles)
        If idsWps.Count = 0 Then Return New List(Of WpsOpcionItem)

        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The label is the trimmed procedure, or "WPS" when it is null or empty, followed by the
        ' id in brackets: an empty procedure with id 5 gives "WPS [5]".
        Dim consulta = "SELECT w.id_wps, CONCAT(IFNULL(NULLIF(TRIM(w.procedimiento),''),'WPS'), ' [', w.id_wps, ']') AS nombre FROM gstpr_calidad_wps w WHERE w.f_eliminar IS NULL AND w.id_wps IN (" & String.Join(",", idsWps) & ") ORDER BY w.id_wps ASC"
        Dim dt = ConsultaDt(MyFunciones, consulta)
        Dim opciones As New List(Of WpsOpcionItem)

        If dt Is Nothing Then Return opciones

        For Each row As DataRow In dt.Rows
            Dim idWps = Convert.ToInt32(row("id_wps"))
            opciones.Add(New WpsOpcionItem With {
                .Id = idWps,
                .Texto = Convert.ToString(row("nombre"))
            })
        Next

        Return opciones
    End Function

    ''' <summary>
    ''' Splits on commas, trims each piece and keeps only positive integers in their original order,
    ''' duplicates included: "3, x,0, 7" gives [3, 7]. Nothing or whitespace gives an empty list.
    ''' </summary>
    Private Function ParsearIdsWpsCompatibles(wpsCompatibles As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        If String.IsNullOrWhiteSpace(wpsCompatibles) Then Return ids

        For Each valorRaw In wpsCompatibles.Split(","c)
            Dim idWps As Integer = 0
            Dim valor = valorRaw.Trim()
            If Integer.TryParse(valor, idWps) AndAlso idWps > 0 Then
                ids.Add(idWps)
            End If
        Next

        Return ids
    End Function

    ''' <summary>
    ''' Parses the string again on each call, so the count follows the same rules as
    ''' ParsearIdsWpsCompatibles.
    ''' </summary>
    Private Function ContarIdsWpsCompatibles(wpsCompatibles As String) As Integer
        Return ParsearIdsWpsCompatibles(wpsCompatibles).Count
    End Function


    ''' <summary>
    ''' Parses the string again on each call; an id that parsing drops, such as zero, is never
    ''' found.
    ''' </summary>
    Private Function EsIdWpsEnCompatibles(idWps As Integer, wpsCompatibles As String) As Boolean
        Return ParsearIdsWpsCompatibles(wpsCompatibles).Contains(idWps)
    End Function

    ''' <summary>
    ''' Picks display text in order of preference. If there is a positive id and a non-blank
    ''' procedure, it returns "procedure [id]". Otherwise it returns the first non-empty comma piece
    ''' of the compatibles text, trimmed, so ("", 0, "A, B") gives "A". Failing that it returns "WPS
    ''' [id]" for a positive id, and an empty string for anything else.
    ''' </summary>
    Private Function FormatearTextoWps(procedimiento As String, idWps As Integer, wpsCompatiblesTexto As String) As String
        If idWps > 0 AndAlso Not String.IsNullOrWhiteSpace(procedimiento) Then
            Return $"{procedimiento.Trim()} [{idWps}]"
        End If

        If Not String.IsNullOrWhiteSpace(wpsCompatiblesTexto) Then
            Dim opciones = wpsCompatiblesTexto.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            If opciones.Length > 0 Then Return opciones(0).Trim()
            ' Reached only when the text is made of commas alone, such as ",,", because
            ' RemoveEmptyEntries then leaves no pieces.
            Return wpsCompatiblesTexto.Trim()
        End If

        If idWps > 0 Then
            Return $"WPS [{idWps}]"
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns an empty string for a Nothing row, a missing column or DBNull; any other value goes
    ''' through Convert.ToString.
    ''' </summary>
    Private Function ObtenerCampoTexto(fila As DataRow, nombreColumna As String) As String
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(nombreColumna) Then Return String.Empty
        If fila(nombreColumna) Is DBNull.Value Then Return String.Empty
        Return Convert.ToString(fila(nombreColumna))
    End Function

    ''' <summary>
    ''' Returns -1 when the row is Nothing, the grid has no id_union column, the cell is empty or
    ''' DBNull, or the value doesn't parse. Zero and negative values come back as parsed, so callers
    ''' test for &gt; 0.
    ''' </summary>
    Private Function ObtenerIdUnionDesdeFilaGrid(row As DataGridViewRow) As Integer
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains("id_union") Then Return -1

        Dim valor = row.Cells("id_union").Value
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return -1

        Dim idUnion As Integer = 0
        If Integer.TryParse(Convert.ToString(valor), idUnion) Then
            Return idUnion
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Looks first for a column named "wps", then for a column whose DataPropertyName or HeaderText
    ''' equals "wps" ignoring case, so a bound column titled "WPS" is still found. Returns -1 for a
    ''' Nothing grid or when no column matches.
    ''' </summary>
    Private Function ObtenerColumnaIndexWps(dtg As DataGridView) As Integer
        If dtg Is Nothing Then Return -1
        If dtg.Columns.Contains("wps") Then Return dtg.Columns("wps").Index

        For Each columna As DataGridViewColumn In dtg.Columns
            If String.Equals(columna.DataPropertyName, "wps", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(columna.HeaderText, "wps", StringComparison.OrdinalIgnoreCase) Then
                Return columna.Index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Opens a modal picker only for a valid row of a positive union id that has more than one WPS
    ''' option; a single option needs no choice. On OK, the option's Texto goes into the row's wps
    ''' cell and its Id into _wpsIdPorUnion. On Cancel, or with no selection, both stay as they
    ''' were, and the form is disposed on both paths.
    ''' </summary>
    Private Sub MostrarSelectorWpsUnion(dtg As DataGridView, rowIndex As Integer)
        If dtg Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dtg.Rows.Count Then Return

        Dim idUnion = ObtenerIdUnionDesdeFilaGrid(dtg.Rows(rowIndex))
        If idUnion <= 0 OrElse Not _wpsOpcionesPorUnion.ContainsKey(idUnion) Then Return

        Dim opciones = _wpsOpcionesPorUnion(idUnion)
        If opciones Is Nothing OrElse opciones.Count <= 1 Then Return

        Dim frm As New Form
        frm.Text = $"Seleccionar WPS · Unión {idUnion}"
        frm.FormBorderStyle = FormBorderStyle.FixedDialog
        frm.StartPosition = FormStartPosition.CenterParent
        frm.MinimizeBox = False
        frm.MaximizeBox = False
        frm.ClientSize = New Size(460, 110)

        Dim lbl As New Label With {
            .Text = "Varios WPS compatibles. Elija el que se aplicará:",
            .AutoSize = False,
            .Location = New Point(12, 10),
            .Size = New Size(436, 24)
        }

        Dim cmbWps As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(12, 38),
            .Size = New Size(436, 24)
        }
        ' The items are WpsOpcionItem objects, so the combo shows their ToString, which is Texto,
        ' while the Id stays available through a cast.
        For Each opcion In opciones
            cmbWps.Items.Add(opcion)
        Next

        Dim wpsActual As Integer = 0
        If _wpsIdPorUnion.TryGetValue(idUnion, wpsActual) Then
            For i As Integer = 0 To cmbWps.Items.Count - 1
                Dim item = TryCast(cmbWps.Items(i), WpsOpcionItem)
                If item IsNot Nothing AndAlso item.Id = wpsActual Then
                    cmbWps.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        If cmbWps.SelectedIndex < 0 AndAlso cmbWps.Items.Count > 0 Then
            cmbWps.SelectedIndex = 0
        End If

        ' Setting DialogResult on each button makes a click close the modal form with that result.
        Dim btnAceptar As New Button With {
            .Text = "Aceptar",
            .DialogResult = DialogResult.OK,
            .Location = New Point(268, 72),
            .Size = New Size(88, 28)
        }

        Dim btnCancelar As New Button With {
            .Text = "Cancelar",
            .DialogResult = DialogResult.Cancel,
            .Location = New Point(360, 72),
            .Size = New Size(88, 28)
        }

        frm.Controls.AddRange(New Control() {lbl, cmbWps, btnAceptar, btnCancelar})
        frm.AcceptButton = btnAceptar
        frm.CancelButton = btnCancelar

        ' ShowDialog(Me) makes this form the owner, which CenterParent uses to center the picker
        ' over it.
        If frm.ShowDialog(Me) <> DialogResult.OK OrElse cmbWps.SelectedItem Is Nothing Then
            frm.Dispose()
            Return
        End If

        Dim opcionSeleccionada = DirectCast(cmbWps.SelectedItem, WpsOpcionItem)
        Dim colWps = ObtenerColumnaIndexWps(dtg)
        If colWps >= 0 Then
            dtg.Rows(rowIndex).Cells(colWps).Value = opcionSeleccionada.Texto
        End If

        ' The Id is stored even when no wps column is found, so the choice is kept for the union
        ' though the grid doesn't show it.
        _wpsIdPorUnion(idUnion) = opcionSeleccionada.Id
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Finds tlp_isometricos inside gb_isometricos and returns the id from the text of the first
    ''' button whose Tag is 1, through MyFunciones.id_dato. Returns -1 if the panel is missing or no
    ''' button has a Tag of 1.
    ''' </summary>
    Private Function ObtenerIdIsometricoSeleccionadoEnVista() As Integer
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_isometricos As TableLayoutPanel = Nothing
        For Each Control As Control In MyFunciones.ObtenerControles(Of TableLayoutPanel)(gb_isometricos)
            If Control.Name = "tlp_isometricos" Then
                tlp_isometricos = DirectCast(Control, TableLayoutPanel)
                Exit For
            End If
        Next

        If tlp_isometricos Is Nothing Then Return -1

        For Each btt As Control In MyFunciones.ObtenerControles(Of Button)(tlp_isometricos)
            If Convert.ToInt32(btt.Tag) = 1 Then
                Return CInt(MyFunciones.id_dato(btt.Text))
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Full-row multi-select lets several selected unions show at once. Calling RemoveHandler
    ''' before AddHandler keeps repeated calls from attaching CellClick twice, because removing a
    ''' handler that was never attached does nothing. The last two calls wire the buttons and do a
    ''' first sync.
    ''' </summary>
    Private Sub ConfigurarSincronizacionGridUniones()
        Dim dtg = ObtenerGridAvancesUniones()
        If dtg Is Nothing Then Return

        dtg.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dtg.MultiSelect = True

        RemoveHandler dtg.CellClick, AddressOf GridAvancesUniones_CellClick
        AddHandler dtg.CellClick, AddressOf GridAvancesUniones_CellClick

        EnlazarSincronizacionBotonesUniones()
        ActualizarMarcadoGridUnionesDesdeBotones()
    End Sub

    ''' <summary>
    ''' Union buttons are recognised by a parent Tag of "BTT"; bt_todos and bt_ninguno are hooked
    ''' too because they change many buttons at once. The handler is removed and added again, which
    ''' places it after Click handlers attached earlier, so it reads their updated Tags.
    ''' </summary>
    Private Sub EnlazarSincronizacionBotonesUniones()
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each btt In MyFunciones.ObtenerControles(Of Button)(gb_uniones)
            Dim _btt = TryCast(btt, Button)
            If _btt Is Nothing Then Continue For

            Dim esBotonUnion As Boolean = (_btt.Parent IsNot Nothing AndAlso String.Equals(Convert.ToString(_btt.Parent.Tag), "BTT", StringComparison.OrdinalIgnoreCase))
            Dim esBotonMasivo As Boolean = String.Equals(_btt.Name, "bt_todos", StringComparison.OrdinalIgnoreCase) OrElse
                                           String.Equals(_btt.Name, "bt_ninguno", StringComparison.OrdinalIgnoreCase)

            If esBotonUnion OrElse esBotonMasivo Then
                RemoveHandler _btt.Click, AddressOf SincronizarGridTrasCambioBotonUnion
                AddHandler _btt.Click, AddressOf SincronizarGridTrasCambioBotonUnion
            End If
        Next
    End Sub

    Private Sub SincronizarGridTrasCambioBotonUnion(sender As Object, e As EventArgs)
        ActualizarMarcadoGridUnionesDesdeBotones()
    End Sub

    Private Function ObtenerGridAvancesUniones() As DataGridView
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each dtg As Control In MyFunciones.ObtenerControles(Of DataGridView)(gb_avances_union)
            If String.Equals(dtg.Name, "dtg_avances_union", StringComparison.OrdinalIgnoreCase) Then
                Return DirectCast(dtg, DataGridView)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Clicking the wps cell of a union listed in _wpsRequiereSeleccionManualUnion opens the picker
    ''' and returns without toggling the union. A click on any other cell toggles the union's
    ''' button, updates the counter with that button as sender, and rebuilds the grid selection.
    ''' Header clicks, rows without a parseable id and unions without a button are ignored.
    ''' </summary>
    Private Sub GridAvancesUniones_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return

        Dim dtg = TryCast(sender, DataGridView)
        If dtg Is Nothing OrElse Not dtg.Columns.Contains("id_union") Then Return

        If e.ColumnIndex >= 0 Then
            Dim colWps = ObtenerColumnaIndexWps(dtg)
            If colWps >= 0 AndAlso e.ColumnIndex = colWps Then
                Dim idUnionFila = ObtenerIdUnionDesdeFilaGrid(dtg.Rows(e.RowIndex))
                If idUnionFila > 0 AndAlso _wpsRequiereSeleccionManualUnion.Contains(idUnionFila) Then
                    MostrarSelectorWpsUnion(dtg, e.RowIndex)
                    Return
                End If
            End If
        End If

        Dim idUnionVal = dtg.Rows(e.RowIndex).Cells("id_union").Value
        If idUnionVal Is Nothing OrElse idUnionVal Is DBNull.Value Then Return

        Dim idUnion As Integer = 0
        If Not Integer.TryParse(Convert.ToString(idUnionVal), idUnion) Then Return

        Dim btnUnion = ObtenerBotonUnionPorId(idUnion)
        If btnUnion Is Nothing Then Return

        AlternarSeleccionBotonUnion(btnUnion)
        acceder_a_contador_uniones_seleccionadas(btnUnion, EventArgs.Empty)
        ActualizarMarcadoGridUnionesDesdeBotones()
    End Sub

    ''' <summary>
    ''' A Tag of 1 turns into 0 with the default colour; any other Tag, including Nothing, which
    ''' Convert.ToInt32 reads as 0, turns into 1 with PaleGreen.
    ''' </summary>
    Private Sub AlternarSeleccionBotonUnion(btUnion As Button)
        If btUnion Is Nothing Then Return
        If Convert.ToInt32(btUnion.Tag) = 1 Then
            btUnion.Tag = 0
            btUnion.BackColor = SystemColors.Control
        Else
            btUnion.Tag = 1
            btUnion.BackColor = Color.PaleGreen
        End If
    End Sub

    ''' <summary>
    ''' Only buttons whose parent Tag is "BTT" count. The text from id_dato is compared as a string
    ''' with idUnion.ToString, and the first match is returned.
    ''' </summary>
    Private Function ObtenerBotonUnionPorId(idUnion As Integer) As Button
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each btt In MyFunciones.ObtenerControles(Of Button)(gb_uniones)
            Dim _btt = TryCast(btt, Button)
            If _btt Is Nothing OrElse _btt.Parent Is Nothing Then Continue For
            If Not String.Equals(Convert.ToString(_btt.Parent.Tag), "BTT", StringComparison.OrdinalIgnoreCase) Then Continue For
            If MyFunciones.id_dato(_btt.Text) = idUnion.ToString Then
                Return _btt
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Gathers the distinct ids of union buttons whose Tag is 1, clears the grid selection and
    ''' selects each row whose id_union is among them. The selection is rebuilt from the buttons
    ''' alone, so rows whose button is off are deselected even if the user selected them in the
    ''' grid.
    ''' </summary>
    Private Sub ActualizarMarcadoGridUnionesDesdeBotones()
        Dim dtg = ObtenerGridAvancesUniones()
        If dtg Is Nothing OrElse Not dtg.Columns.Contains("id_union") Then Return

        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim idsUnionSeleccionados As New List(Of Integer)
        For Each btt In MyFunciones.ObtenerControles(Of Button)(gb_uniones)
            Dim _btt = TryCast(btt, Button)
            If _btt Is Nothing OrElse _btt.Parent Is Nothing Then Continue For
            If Not String.Equals(Convert.ToString(_btt.Parent.Tag), "BTT", StringComparison.OrdinalIgnoreCase) Then Continue For
            If Convert.ToInt32(_btt.Tag) <> 1 Then Continue For

            Dim idUnion As Integer
            If Integer.TryParse(MyFunciones.id_dato(_btt.Text), idUnion) AndAlso Not idsUnionSeleccionados.Contains(idUnion) Then
                idsUnionSeleccionados.Add(idUnion)
            End If
        Next

        dtg.ClearSelection()
        For Each row As DataGridViewRow In dtg.Rows
            ' The new-row placeholder has no union and is skipped.
            If row.IsNewRow Then Continue For

            Dim valor = row.Cells("id_union").Value
            Dim idUnion As Integer
            If valor IsNot Nothing AndAlso valor IsNot DBNull.Value AndAlso
               Integer.TryParse(Convert.ToString(valor), idUnion) AndAlso idsUnionSeleccionados.Contains(idUnion) Then
                row.Selected = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the state outright rather than toggling, using the same Tag and colour scheme as
    ''' AlternarSeleccionBotonUnion.
    ''' </summary>
    Private Sub EstablecerSeleccionProceso(bt As Button, seleccionado As Boolean)
        If bt Is Nothing Then Return
        bt.Tag = If(seleccionado, 1, 0)
        bt.BackColor = If(seleccionado, Color.PaleGreen, SystemColors.Control)
    End Sub

    ''' <summary>
    ''' Returns the value of the first DateTimePicker under gb_avances as yyyy-MM-dd, because the
    ''' loop returns on its first pass; with no picker it returns today's date.
    ''' </summary>
    Private Function ObtenerFechaSoldadoSeleccionada() As String
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each dtp In MyFunciones.ObtenerControles(Of DateTimePicker)(gb_avances)
            Return dtp.Value.ToString("yyyy-MM-dd")
        Next

        Return Date.Today.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Reads the Tags of bt_proc_gtaw and bt_proc_smaw anywhere on the form. Both selected gives
    ''' "GTAW+SMAW", only SMAW gives "SMAW", and every other case, including neither, gives "GTAW".
    ''' </summary>
    Private Function ObtenerProcesoSoldaduraSeleccionado() As String
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boolbt_proc_smaw As Boolean = False
        Dim boolbt_proc_gtaw As Boolean = False

        For Each Control As Control In MyFunciones.ObtenerControles(Of Button)(Me)
            If Control.Name = "bt_proc_gtaw" Then
                boolbt_proc_gtaw = (Convert.ToInt32(Control.Tag) = 1)
            End If

            If Control.Name = "bt_proc_smaw" Then
                boolbt_proc_smaw = (Convert.ToInt32(Control.Tag) = 1)
            End If
        Next

        If boolbt_proc_gtaw AndAlso boolbt_proc_smaw Then
            Return "GTAW+SMAW"
        ElseIf boolbt_proc_smaw Then
            Return "SMAW"
        End If

        Return "GTAW"
    End Function

    ''' <summary>
    ''' Finds gb_empleados and clears its tb_empleado text and button tooltips. Each button that
    ''' EsBotonEmpleadoProduccion accepts gets the default colour, a Tag of 0 and an empty
    ''' AccessibleName. The WPS welder combo is then reloaded with its defaults. If gb_empleados is
    ''' not found, the loops search an empty new GroupBox and change nothing.
    ''' </summary>
    Public Sub borrar_boton_datos_produccion()
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_empleados As New GroupBox
        For Each Control As Control In MyFunciones.ObtenerControles(Of GroupBox)(Me)
            If Control.Name = "gb_empleados" Then
                tb_empleados = DirectCast(Control, GroupBox)
                Exit For
            End If
        Next

        Dim cmb_wps_soldador As ComboBox
        Dim tb_empleado As New TextBox

        For Each Control As Control In MyFunciones.ObtenerControles(Of TextBox)(tb_empleados)
            If Control.Name = "tb_empleado" Then
                DirectCast(Control, TextBox).ResetText()
                Exit For
            End If
        Next
        LimpiarTooltipsBotonesEmpleados(tb_empleados)

        For Each Control As Button In MyFunciones.ObtenerControles(Of Button)(tb_empleados)
            Dim bt = TryCast(Control, Button)
            If bt IsNot Nothing AndAlso EsBotonEmpleadoProduccion(bt.Name) Then
                bt.BackColor = SystemColors.Control
                bt.Tag = 0
                bt.AccessibleName = ""
            End If
        Next

        cmb_wps_soldador = ObtenerComboWpsSoldador()
        If cmb_wps_soldador IsNot Nothing Then
            CargarComboWpsPorDefecto(cmb_wps_soldador)
        End If
    End Sub
    ''' <summary>
    ''' Keeps one copy of the combo's DataTable, taken the first time, as the unfiltered source, and
    ''' attaches TextChanged only once. The DataSource must be a DataTable here, or DirectCast
    ''' throws.
    ''' </summary>
    Private Sub RegistrarComboBox(ByVal cb As ComboBox)
        If Not originalTables.ContainsKey(cb) Then
            originalTables(cb) = DirectCast(cb.DataSource, DataTable).Copy()
        End If
        If Not filteringFlags.ContainsKey(cb) Then
            filteringFlags(cb) = False
        End If
        RemoveHandler cb.TextChanged, AddressOf buscar_texto_en_combobox
        AddHandler cb.TextChanged, AddressOf buscar_texto_en_combobox
    End Sub
    ''' <summary>
    ''' Filters the combo's rows by substring on the DisplayMember column, after lower-casing and
    ''' running MyFunciones.RemoveDiacritics on both sides. Empty text restores the original table,
    ''' and a combo with no DataTable source is left alone.
    ''' </summary>
    Public Sub buscar_texto_en_combobox(sender As Object, e As EventArgs)
        Dim MyFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cb As ComboBox = DirectCast(sender, ComboBox)

        If Not filteringFlags.ContainsKey(cb) Then filteringFlags(cb) = False
        If Not originalTables.ContainsKey(cb) Then
            Dim srcDT = TryCast(cb.DataSource, DataTable)
            If srcDT Is Nothing Then
                Exit Sub
            Else
                originalTables(cb) = srcDT.Copy()
            End If
        End If
        ' The flag blocks nested runs, since replacing the DataSource changes Text and raises
        ' TextChanged again.
        If filteringFlags(cb) Then Exit Sub
        filteringFlags(cb) = True
        Try
            Dim originalDT As DataTable = originalTables(cb)
            Dim searchText = MyFunciones.RemoveDiacritics(cb.Text.ToLower())
            If searchText = String.Empty Then
                cb.DataSource = originalDT
                filteringFlags(cb) = False
                Exit Sub
            End If

            ' Clone copies only the schema, so ImportRow fills a table with the same columns as
            ' the original.
            Dim filteredDT As DataTable = originalDT.Clone()
            For Each row As DataRow In originalDT.Rows
                If MyFunciones.RemoveDiacritics(row(cb.DisplayMember).ToString().ToLower()).Contains(searchText) Then
                    filteredDT.ImportRow(row)
                End If
            Next

            cb.DataSource = Nothing
            cb.DataSource = filteredDT
            ' After filtering, the display and value members are forced to Nombre and Id, so the
            ' source table needs columns with those names.
            cb.DisplayMember = "Nombre"
            cb.ValueMember = "Id"
            ' BeginInvoke queues PropagateToSimilar to run after this handler and the DataSource
            ' rebinding have finished.
            cb.BeginInvoke(New MethodInvoker(Sub()
                                                 PropagateToSimilar(cb)
                                             End Sub))
        Catch ex As Exception
            ' Clearing the flag on an error lets later typing filter again.
            filteringFlags(cb) = False
        End Try
    End Sub

    ''' <summary>
    ''' Combo item that keeps a WPS id with its label; ToString returns Texto, or an empty string
    ''' when Texto is Nothing, so the combo shows the label.
    ''' </summary>
    Private Class WpsOpcionItem
        Public Property Id As Integer
        Public Property Texto As String

        Public Overrides Function ToString() As String
            Return If(Texto, "")
        End Function
    End Class
End Class
