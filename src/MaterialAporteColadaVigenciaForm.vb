' A Windows Forms window that lists, saves and imports validity periods of coladas for material de
' aporte within one asunto, all through MySQL stored procedures. The constructor keeps the asunto
' and user ids, builds the whole layout in code, and hooks Load so the list fills when the window
' opens. Searching fills the read-only material fields, and saving reads the id back from them, so
' a material must be selected before a save can succeed. Each database handler opens its own
' Conexion, closes it after success, and closes it again in Finally if an error left it open.
Imports System.Globalization
Imports MySqlConnector

Partial Public Class MaterialAporteColadaVigenciaForm
    ''' <summary>
    ''' Scopes every stored procedure call and the status label; it is fixed for the life of the
    ''' form.
    ''' </summary>
    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String

    Public Sub New(idAsunto As Integer, authId As String)
        _idAsunto = idAsunto
        ' A null user id becomes an empty string, so the value sent as p_e_crear on save and
        ' migration is never Nothing.
        _authId = If(authId, "")
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Coladas material de aporte (vigencia por fecha)"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 1100
        Me.Height = 700
        Me.MinimumSize = New Size(900, 560)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        ' Fixed 130 px band for the three input rows, the grid takes all remaining height, and a
        ' fixed 44 px strip holds the status label.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 130))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

        Dim top As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 8,
            .RowCount = 3,
            .Padding = New Padding(8)
        }
        ' Eight columns: fixed widths of 90, 90, 70 and 110 px at indexes 0, 3, 5 and 7, with the
        ' percentage columns sharing what is left; the column indexes and spans below count
        ' against this order.
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 15))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        top.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))

        txtBuscarMaterial = New TextBox() With {.Dock = DockStyle.Fill}
        ' These three boxes are read-only and are written only by SeleccionarMaterial, so the id
        ' that GuardarVigencia parses can only come from a search.
        txtIdMaterial = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True}
        txtMaterial = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True}
        txtFNumber = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True}
        txtColada = New TextBox() With {.Dock = DockStyle.Fill}
        ' Defaults to today; only its date part is sent when saving.
        dtpInicio = New DateTimePicker() With {.Dock = DockStyle.Fill, .Format = DateTimePickerFormat.Short, .Value = Date.Today}
        ' Read only when the list is refreshed; ticking it does not reload the grid until
        ' Refrescar is pressed.
        chkSoloVigentes = New CheckBox() With {.Text = "Solo vigentes", .AutoSize = True, .Checked = False}

        Dim btnBuscar As New Button() With {.Text = "Buscar...", .Dock = DockStyle.Fill, .AutoSize = True}
        Dim btnGuardar As New Button() With {.Text = "Guardar vigencia", .Dock = DockStyle.Fill, .AutoSize = True}
        Dim btnRefrescar As New Button() With {.Text = "Refrescar", .Dock = DockStyle.Fill, .AutoSize = True}
        Dim btnMigrar As New Button() With {.Text = "Migrar legacy", .Dock = DockStyle.Fill, .AutoSize = True}

        AddHandler btnBuscar.Click, AddressOf BuscarMaterial
        AddHandler btnGuardar.Click, AddressOf GuardarVigencia
        AddHandler btnRefrescar.Click, AddressOf RefrescarLista
        AddHandler btnMigrar.Click, AddressOf MigrarLegacy

        top.Controls.Add(New Label() With {.Text = "Buscar mat.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        top.Controls.Add(txtBuscarMaterial, 1, 0)
        top.SetColumnSpan(txtBuscarMaterial, 2)
        top.Controls.Add(btnBuscar, 3, 0)
        top.Controls.Add(chkSoloVigentes, 4, 0)
        top.SetColumnSpan(chkSoloVigentes, 2)
        top.Controls.Add(btnRefrescar, 6, 0)
        top.Controls.Add(btnMigrar, 7, 0)

        top.Controls.Add(New Label() With {.Text = "id_material", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        top.Controls.Add(txtIdMaterial, 1, 1)
        top.Controls.Add(New Label() With {.Text = "Material", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 1)
        top.Controls.Add(txtMaterial, 3, 1)
        top.SetColumnSpan(txtMaterial, 2)
        top.Controls.Add(New Label() With {.Text = "F_Number", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 5, 1)
        top.Controls.Add(txtFNumber, 6, 1)
        top.SetColumnSpan(txtFNumber, 2)

        top.Controls.Add(New Label() With {.Text = "Colada", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        top.Controls.Add(txtColada, 1, 2)
        top.SetColumnSpan(txtColada, 2)
        top.Controls.Add(New Label() With {.Text = "Desde", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 3, 2)
        top.Controls.Add(dtpInicio, 4, 2)
        top.Controls.Add(btnGuardar, 5, 2)
        ' Spans columns 5 to 7 so the save button fills the rest of the third row.
        top.SetColumnSpan(btnGuardar, 3)

        ' Columns are generated from whatever DataTable the listing procedure returns, so the
        ' grid's column set follows that result.
        dgv = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AutoGenerateColumns = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        }

        lblEstado = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0),
            .Text = "Asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        }

        root.Controls.Add(top, 0, 0)
        root.Controls.Add(dgv, 0, 1)
        root.Controls.Add(lblEstado, 0, 2)
        Me.Controls.Add(root)

        ' The first list load waits for Load, so the constructor itself does no database work.
        AddHandler Me.Load, AddressOf FormLoad
    End Sub

    Private Sub FormLoad(sender As Object, e As EventArgs)
        RefrescarLista(sender, e)
    End Sub

    ''' <summary>
    ''' Lists the asunto's periods with the material filter sent as DBNull and the checkbox sent as
    ''' 1 or 0; each call replaces the grid's DataSource with a fresh table.
    ''' </summary>
    Private Sub RefrescarLista(sender As Object, e As EventArgs)
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("sp_colada_vigencia_listar", cnx.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                cmd.Parameters.AddWithValue("p_id_material_base", DBNull.Value)
                cmd.Parameters.AddWithValue("p_solo_vigentes", If(chkSoloVigentes.Checked, 1, 0))
                Using da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    dgv.DataSource = dt
                End Using
            End Using
            cnx.CerrarConexion()
            ' With AllowUserToAddRows off the grid shows no placeholder row, so the count equals
            ' the returned rows; for example 12 rows on asunto 5 gives "Asunto 5 | filas: 12".
            lblEstado.Text = "Asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | filas: " & dgv.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' The message shows cnx.ModoEntornoResuelto so the user can see which environment the
            ' connection used when the procedure failed.
            MessageBox.Show(
                "No se pudo cargar vigencias: " & ex.Message & vbCrLf & vbCrLf &
                "Entorno conexión: " & cnx.ModoEntornoResuelto & vbCrLf &
                "Si el error indica que el procedimiento no existe, ejecute en PRE el script db/material_aporte_colada_vigencia_pre.sql y vuelva a abrir el formulario.",
                "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If cnx.IsOpen() Then cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Searches with the trimmed text (null becomes empty): no rows shows a notice, exactly one row
    ''' is selected directly, and two or more open a modal picker.
    ''' </summary>
    Private Sub BuscarMaterial(sender As Object, e As EventArgs)
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("sp_homolog_material_base_buscar", cnx.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("p_texto", (If(txtBuscarMaterial.Text, "")).Trim())
                Using da As New MySqlDataAdapter(cmd)
                    Dim dt As New DataTable()
                    da.Fill(dt)
                    If dt.Rows.Count = 0 Then
                        MessageBox.Show("Sin resultados.", "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Leaving from inside Try still runs Finally, which closes the connection.
                        Exit Sub
                    End If
                    If dt.Rows.Count = 1 Then
                        SeleccionarMaterial(dt.Rows(0))
                        Exit Sub
                    End If
                    ' The picker grid is bound to the same result table; closing the picker
                    ' without a double-click leaves the current material fields unchanged.
                    Using dlg As New Form()
                        dlg.Text = "Seleccionar material de aporte"
                        dlg.StartPosition = FormStartPosition.CenterParent
                        dlg.Width = 700
                        dlg.Height = 400
                        Dim g As New DataGridView() With {
                            .Dock = DockStyle.Fill,
                            .ReadOnly = True,
                            .DataSource = dt,
                            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                        }
                        AddHandler g.CellDoubleClick,
                             Sub(s, ev)
                                 If g.CurrentRow IsNot Nothing Then
                                     ' The picker's source is a DataTable, so each bound item is a
                                     ' DataRowView whose Row is passed on.
                                     Dim r = DirectCast(g.CurrentRow.DataBoundItem, DataRowView).Row
                                     SeleccionarMaterial(r)
                                     dlg.DialogResult = DialogResult.OK
                                     dlg.Close()
                                 End If
                             End Sub
                        dlg.Controls.Add(g)
                        ' The dialog is modal and the connection stays open until it closes, since
                        ' CerrarConexion runs only after ShowDialog returns.
                        dlg.ShowDialog(Me)
                    End Using
                End Using
            End Using
            cnx.CerrarConexion()
        Catch ex As Exception
            MessageBox.Show("Error buscando material: " & ex.Message, "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If cnx.IsOpen() Then cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Expects the columns id_material_base, material_base and f_number in the row; a DBNull value
    ''' converts to an empty string, and an empty id later makes GuardarVigencia refuse to save.
    ''' </summary>
    Private Sub SeleccionarMaterial(row As DataRow)
        txtIdMaterial.Text = Convert.ToString(row("id_material_base"), CultureInfo.InvariantCulture)
        txtMaterial.Text = Convert.ToString(row("material_base"), CultureInfo.InvariantCulture)
        txtFNumber.Text = Convert.ToString(row("f_number"), CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Checks both inputs before opening any connection: the id must parse as an integer above
    ''' zero, and the colada must be non-empty after trimming, so "  A12 " is saved as "A12" and "
    ''' " is refused.
    ''' </summary>
    Private Sub GuardarVigencia(sender As Object, e As EventArgs)
        Dim idMaterial As Integer = 0
        If Not Integer.TryParse((If(txtIdMaterial.Text, "")).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idMaterial) OrElse idMaterial <= 0 Then
            MessageBox.Show("Seleccione un material de aporte.", "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim colada As String = (If(txtColada.Text, "")).Trim()
        If colada.Length = 0 Then
            MessageBox.Show("Indique la colada.", "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("sp_colada_vigencia_guardar", cnx.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                cmd.Parameters.AddWithValue("p_id_material_base", idMaterial)
                cmd.Parameters.AddWithValue("p_colada", colada)
                ' Date drops any time of day the picker's Value might hold, so only the day is
                ' stored as the period start.
                cmd.Parameters.AddWithValue("p_f_inicio", dtpInicio.Value.Date)
                cmd.Parameters.AddWithValue("p_e_crear", _authId)
                cmd.ExecuteNonQuery()
            End Using
            cnx.CerrarConexion()
            ' Any closing of a previous period happens inside the procedure; the form sends no
            ' separate statement for it.
            MessageBox.Show("Vigencia guardada. El tramo anterior se cerró automáticamente.", "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Only the colada is cleared; the material fields stay filled, so another colada for
            ' the same material needs no new search.
            txtColada.Clear()
            ' The reload opens its own connection, after this one has already been closed.
            RefrescarLista(sender, e)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.Message, "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If cnx.IsOpen() Then cnx.CerrarConexion()
        End Try
    End Sub

    Private Sub MigrarLegacy(sender As Object, e As EventArgs)
        Dim r = MessageBox.Show(
            "Importará coladas desde gstpr_calidad_material_base_coladas_tipo_asunto para el asunto " & _idAsunto.ToString(CultureInfo.InvariantCulture) &
            " (solo materiales sin vigencia)." & vbCrLf & "¿Continuar?",
            "Coladas aporte", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Any answer other than Yes stops before a connection is created.
        If r <> DialogResult.Yes Then Exit Sub
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Dim filas As Integer = 0
            Using cmd As New MySqlCommand("sp_colada_vigencia_migrar_legacy", cnx.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                ' A fixed default start date is passed to the procedure along with the asunto and
                ' the user id.
                cmd.Parameters.AddWithValue("p_f_inicio_default", New Date(2020, 1, 1))
                cmd.Parameters.AddWithValue("p_e_crear", _authId)
                Using rdr As MySqlDataReader = cmd.ExecuteReader()
                    ' Only the first result row is read; if there is no row or filas_insertadas is
                    ' DBNull, the reported count stays 0.
                    If rdr.Read() AndAlso Not rdr.IsDBNull(rdr.GetOrdinal("filas_insertadas")) Then
                        filas = Convert.ToInt32(rdr("filas_insertadas"), CultureInfo.InvariantCulture)
                    End If
                End Using
            End Using
            cnx.CerrarConexion()
            MessageBox.Show("Migración completada. Filas insertadas: " & filas.ToString(CultureInfo.InvariantCulture), "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Information)
            RefrescarLista(sender, e)
        Catch ex As Exception
            MessageBox.Show("Error en migración: " & ex.Message, "Coladas aporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If cnx.IsOpen() Then cnx.CerrarConexion()
        End Try
    End Sub
End Class
