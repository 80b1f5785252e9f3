' Shows, for one asunto, the welded unions that failed WPS homologation, and lets the user mark
' them as resolved so they can be resent, one at a time or as a batch. Each view button calls
' CargarRevalidacion with a state filter. That method runs the revalidation stored procedure,
' binds its rows to the grid and builds the summary line. When no filter is given it also runs a
' summary procedure first. Both marking actions read the reason text through
' ObtenerMotivoResolucion, call their own procedure and then reload the unfiltered view, so the
' counts are fresh after every change.
Imports System.Data
Imports MySqlConnector

Public Class LorneRel_NoHomologadasForm

    ''' <summary>
    ''' Sent as p_id_asunto to every procedure and shown in each summary and confirmation text.
    ''' </summary>
    Private ReadOnly _idAsunto As Integer
    ''' <summary>
    ''' Passed as p_e_mod to both marking procedures. A null value is stored as an empty string, so
    ''' the parameter always gets a value.
    ''' </summary>
    Private ReadOnly _authId As String

    ''' <summary>
    ''' Applied as the ADO.NET CommandTimeout, which is in seconds, to every command here. That
    ''' allows 15 minutes, well beyond the 1-3 minutes promised in the loading label.
    ''' </summary>
    Private Const TimeoutRevalidacionSeg As Integer = 900

    Public Sub New(ByVal idAsunto As Integer, ByVal authId As String)
        _idAsunto = idAsunto
        _authId = If(authId, "")
        InicializarUi()
    End Sub

    ''' <summary>
    ''' Builds the whole UI in code as four stacked rows: the summary label (36 px), the grid (all
    ''' remaining height), the reason row (54 px) and the button bar (44 px).
    ''' </summary>
    Private Sub InicializarUi()
        Me.Text = "No homologadas WPS (revalidacion y reenvio)"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 1280
        Me.Height = 720
        Me.MinimumSize = New Size(960, 580)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

        lblResumen = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0)
        }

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

        Dim motivoPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2
        }
        motivoPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 240.0F))
        motivoPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim lblMotivo As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Motivo resolucion (opcional):",
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0)
        }
        ' The starting text is the same string ObtenerMotivoResolucion falls back to, so a cleared
        ' box gives the same reason as an untouched one.
        txtMotivo = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Homologacion WPS resuelta tras revalidacion."
        }
        motivoPanel.Controls.Add(lblMotivo, 0, 0)
        motivoPanel.Controls.Add(txtMotivo, 1, 0)

        ' RightToLeft flow puts the first control added at the right edge. That is why Cerrar is
        ' added first and Refrescar last, so Refrescar appears leftmost.
        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 8, 8, 0)
        }
        Dim btnCerrar As New Button() With {
            .Text = "Cerrar",
            .AutoSize = True,
            .DialogResult = DialogResult.Cancel
        }
        btnRefrescar = New Button() With {
            .Text = "Refrescar todo",
            .AutoSize = True
        }
        btnSoloCasables = New Button() With {
            .Text = "Solo casables",
            .AutoSize = True
        }
        btnSoloOtroProceso = New Button() With {
            .Text = "Otro proceso",
            .AutoSize = True
        }
        btnSoloPendientes = New Button() With {
            .Text = "Solo pendientes",
            .AutoSize = True
        }
        btnMarcarCasablesLote = New Button() With {
            .Text = "Marcar casables (lote)",
            .AutoSize = True
        }
        btnMarcarResuelta = New Button() With {
            .Text = "Marcar seleccion",
            .AutoSize = True
        }

        AddHandler btnRefrescar.Click, AddressOf RefrescarTodo
        AddHandler btnSoloCasables.Click, AddressOf VerSoloCasables
        AddHandler btnSoloOtroProceso.Click, AddressOf VerSoloOtroProceso
        AddHandler btnSoloPendientes.Click, AddressOf VerSoloPendientes
        AddHandler btnMarcarCasablesLote.Click, AddressOf MarcarCasablesLote
        AddHandler btnMarcarResuelta.Click, AddressOf MarcarResuelta

        buttons.Controls.Add(btnCerrar)
        buttons.Controls.Add(btnMarcarResuelta)
        buttons.Controls.Add(btnMarcarCasablesLote)
        buttons.Controls.Add(btnSoloPendientes)
        buttons.Controls.Add(btnSoloOtroProceso)
        buttons.Controls.Add(btnSoloCasables)
        buttons.Controls.Add(btnRefrescar)

        root.Controls.Add(lblResumen, 0, 0)
        root.Controls.Add(dgv, 0, 1)
        root.Controls.Add(motivoPanel, 0, 2)
        root.Controls.Add(buttons, 0, 3)
        Me.Controls.Add(root)
        ' Esc clicks btnCerrar, and its DialogResult of Cancel closes the form when it is shown
        ' modally.
        Me.CancelButton = btnCerrar
        AddHandler Me.Load, AddressOf FormLoad
    End Sub

    Private Sub FormLoad(sender As Object, e As EventArgs)
        VerSoloPendientes(sender, e)
    End Sub

    ''' <summary>
    ''' Passing Nothing is what turns on the summary procedure and sends a NULL filter to the
    ''' revalidation procedure. The marking actions also call this method to reload after a change.
    ''' </summary>
    Private Overloads Sub RefrescarTodo(sender As Object, e As EventArgs)
        CargarRevalidacion(Nothing)
    End Sub

    Private Overloads Sub VerSoloCasables(sender As Object, e As EventArgs)
        CargarRevalidacion("CASABLE")
    End Sub

    Private Overloads Sub VerSoloPendientes(sender As Object, e As EventArgs)
        CargarRevalidacion("PENDIENTE")
    End Sub

    Private Overloads Sub VerSoloOtroProceso(sender As Object, e As EventArgs)
        CargarRevalidacion("CASADA_OTRO_PROCESO")
    End Sub

    ''' <summary>
    ''' Only an empty or whitespace filter produces the global summary, because the summary
    ''' procedure runs only in that case. The grid is rebound only after a successful fill. On
    ''' failure the catch block returns early, so the grid keeps its previous rows while the label
    ''' shows loading text and the warning appears.
    ''' </summary>
    Private Sub CargarRevalidacion(estadoFiltro As String)
        Dim dt As New DataTable()
        Dim textoResumen As String = ""
        Dim conex As Conexion = Nothing
        EstablecerUiCargando(True, estadoFiltro)

        Try
            conex = New Conexion(Nothing)
            ' This suspend call is paired with ReanudarAutoCierreConexion in the Finally block.
            ' The pairing is kept even when opening or a query throws.
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then
                conex.AbrirConexion(False)
            End If

            ' Fails early with the resolved environment name, or "desconocido". It adds the last
            ' opening failure if one was recorded, or else a hint to check PRE/PRO.
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then
                Throw New InvalidOperationException("Sin conexion a BD (" & If(conex?.ModoEntornoResuelto, "desconocido") & "). " & If(String.IsNullOrWhiteSpace(conex?.UltimoFalloAbrirConexion), "Compruebe el entorno PRE/PRO.", conex.UltimoFalloAbrirConexion))
            End If

            If String.IsNullOrWhiteSpace(estadoFiltro) Then
                Using cmdResumen As New MySqlCommand("sp_no_homologadas_resumen", conex.conexion)
                    cmdResumen.CommandType = CommandType.StoredProcedure
                    cmdResumen.CommandTimeout = TimeoutRevalidacionSeg
                    cmdResumen.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                    Using daResumen As New MySqlDataAdapter(cmdResumen)
                        Dim dsResumen As New DataSet()
                        daResumen.Fill(dsResumen)
                        ' Only the first row of the first result table is read. If the procedure
                        ' returns nothing, textoResumen stays empty and the per-view fallback text
                        ' below is used.
                        If dsResumen.Tables.Count > 0 AndAlso dsResumen.Tables(0).Rows.Count > 0 Then
                            Dim rr As DataRow = dsResumen.Tables(0).Rows(0)
                            textoResumen = "Asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
                                " | entorno: " & conex.ModoEntornoResuelto &
                                " | log: " & Convert.ToString(rr("total_log"), Globalization.CultureInfo.InvariantCulture) &
                                " | casables: " & Convert.ToString(rr("total_casables"), Globalization.CultureInfo.InvariantCulture) &
                                " | pendientes: " & Convert.ToString(rr("total_pendientes"), Globalization.CultureInfo.InvariantCulture) &
                                " | sin WPS guardado: " & Convert.ToString(rr("total_casada_sin_wps"), Globalization.CultureInfo.InvariantCulture) &
                                " | otro WPS: " & Convert.ToString(rr("total_casada_otro_wps"), Globalization.CultureInfo.InvariantCulture) &
                                " | otro proceso: " & Convert.ToString(rr("total_casada_otro_proceso"), Globalization.CultureInfo.InvariantCulture)
                        End If
                    End Using
                End Using
            End If

            Using cmd As New MySqlCommand("sp_no_homologadas_revalidar", conex.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = TimeoutRevalidacionSeg
                cmd.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                ' NULL asks the procedure for every state. The view buttons pass CASABLE,
                ' PENDIENTE or CASADA_OTRO_PROCESO.
                If String.IsNullOrWhiteSpace(estadoFiltro) Then
                    cmd.Parameters.AddWithValue("p_estado_filtro", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("p_estado_filtro", estadoFiltro)
                End If
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            ' Restores the cursor and re-enables the buttons here, because the Return below skips
            ' the normal reset at the end of the method.
            EstablecerUiCargando(False, estadoFiltro)
            Dim sugerencia = ""
            If TypeOf ex Is MySqlException Then
                Dim sqlEx = CType(ex, MySqlException)
                ' Error number 1305, or any message containing "does not exist", is treated as the
                ' procedure being absent in this environment, and the message tells the user which
                ' script to apply.
                If sqlEx.Number = 1305 OrElse ex.Message.IndexOf("does not exist", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    sugerencia = vbCrLf & vbCrLf & "El procedimiento no existe en este entorno. Aplique homologacion_revalidar_no_homologadas_pre.sql en " & If(conex Is Nothing, "PRE/PRO", conex.ModoEntornoResuelto) & "."
                End If
            End If
            ' Any MySqlException, or any error whose message mentions a timeout, gets the advice
            ' to use a filtered view. A missing procedure therefore shows both hints.
            If TypeOf ex Is MySqlException OrElse
               ex.Message.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 Then
                sugerencia &= vbCrLf & vbCrLf & "La revalidacion de 576 uniones puede tardar varios minutos." & vbCrLf &
                    "Pruebe «Solo pendientes» o «Solo casables» en lugar de «Refrescar todo»."
            End If
            MessageBox.Show("No se pudo cargar la revalidacion de no homologadas: " & ex.Message & sugerencia, "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            If conex IsNot Nothing Then
                conex.ReanudarAutoCierreConexion()
                conex.CerrarConexion()
            End If
        End Try

        dgv.DataSource = dt
        Dim vista As String = If(String.IsNullOrWhiteSpace(estadoFiltro), "todas", estadoFiltro.ToLowerInvariant())
        If String.IsNullOrWhiteSpace(textoResumen) Then
            textoResumen = "Asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | vista: " & vista &
                " | filas: " & dt.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                " (use «Refrescar todo» para resumen global log/casables/pendientes)"
        Else
            textoResumen &= " | filas: " & dt.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        lblResumen.Text = textoResumen
        EstablecerUiCargando(False, estadoFiltro)
    End Sub

    ''' <summary>
    ''' Both the label text and the view name follow the same rule as CargarRevalidacion: an empty
    ''' filter reads as "todas", otherwise the filter in lower case. All six action buttons are
    ''' disabled while loading and re-enabled afterwards, whether the load succeeded or failed.
    ''' </summary>
    Private Sub EstablecerUiCargando(cargando As Boolean, estadoFiltro As String)
        Dim vista As String = If(String.IsNullOrWhiteSpace(estadoFiltro), "todas", estadoFiltro.ToLowerInvariant())
        If cargando Then
            lblResumen.Text = "Asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | cargando revalidacion (" & vista & ")... puede tardar 1-3 min"
            Me.Cursor = Cursors.WaitCursor
        Else
            Me.Cursor = Cursors.Default
        End If

        If btnRefrescar IsNot Nothing Then btnRefrescar.Enabled = Not cargando
        If btnSoloCasables IsNot Nothing Then btnSoloCasables.Enabled = Not cargando
        If btnSoloPendientes IsNot Nothing Then btnSoloPendientes.Enabled = Not cargando
        If btnSoloOtroProceso IsNot Nothing Then btnSoloOtroProceso.Enabled = Not cargando
        If btnMarcarCasablesLote IsNot Nothing Then btnMarcarCasablesLote.Enabled = Not cargando
        If btnMarcarResuelta IsNot Nothing Then btnMarcarResuelta.Enabled = Not cargando
    End Sub

    ''' <summary>
    ''' Works on the first selected row only, even when several are selected. The row must come from
    ''' a DataTable that has an id_union column.
    ''' </summary>
    Private Sub MarcarResuelta(sender As Object, e As EventArgs)
        If dgv.SelectedRows Is Nothing OrElse dgv.SelectedRows.Count = 0 Then
            MessageBox.Show("Selecciona al menos una fila.", "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim rowView = TryCast(dgv.SelectedRows(0).DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse Not rowView.Row.Table.Columns.Contains("id_union") Then
            MessageBox.Show("La fila seleccionada no tiene id_union.", "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim idUnion As Integer = Convert.ToInt32(rowView.Row("id_union"), Globalization.CultureInfo.InvariantCulture)
        ' Read before the try block, so a blank reason box still sends the default text.
        Dim motivo As String = ObtenerMotivoResolucion()

        Try
            Dim conex As New Conexion(Nothing)
            ' This opens with AbrirConexion(True), while the loading path uses False, and the
            ' connection here is not wrapped in the suspend/resume pair.
            If Not conex.IsOpen() Then conex.AbrirConexion(True)

            Using cmd As New MySqlCommand("sp_cliente_uniones_marcar_resuelta_para_reenvio", conex.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = TimeoutRevalidacionSeg
                cmd.Parameters.AddWithValue("p_id_union", idUnion)
                cmd.Parameters.AddWithValue("p_motivo", motivo)
                cmd.Parameters.AddWithValue("p_e_mod", _authId)
                cmd.ExecuteNonQuery()
            End Using

            conex.CerrarConexion()
            MessageBox.Show("Union " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & " marcada como resuelta para reenvio.", "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloads the unfiltered view, so the user leaves any filtered view and the summary
            ' counts are recomputed after the change.
            RefrescarTodo(sender, e)
        Catch ex As Exception
            MessageBox.Show("No se pudo marcar como resuelta: " & ex.Message, "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent until the user confirms. The confirmation warns that production p.wps values
    ''' will be filled in where they are empty, which matches p_actualizar_wps = 1.
    ''' </summary>
    Private Sub MarcarCasablesLote(sender As Object, e As EventArgs)
        Dim motivo As String = ObtenerMotivoResolucion()
        If MessageBox.Show("Marcara en lote todas las uniones CASABLES del asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & "." & vbCrLf & "Tambien actualizara p.wps en produccion si estaba vacio." & vbCrLf & vbCrLf & "¿Continuar?", "No homologadas", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            Dim conex As New Conexion(Nothing)
            If Not conex.IsOpen() Then conex.AbrirConexion(True)
            Using cmd As New MySqlCommand("sp_no_homologadas_marcar_resueltas_para_reenvio", conex.conexion)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = TimeoutRevalidacionSeg
                cmd.Parameters.AddWithValue("p_id_asunto", _idAsunto)
                ' Zero makes this a real run, not a dry run.
                cmd.Parameters.AddWithValue("p_dry_run", 0)
                cmd.Parameters.AddWithValue("p_e_mod", _authId)
                cmd.Parameters.AddWithValue("p_actualizar_wps", 1)
                cmd.Parameters.AddWithValue("p_motivo", motivo)
                Using da As New MySqlDataAdapter(cmd)
                    Dim ds As New DataSet()
                    da.Fill(ds)
                    ' Shows the four counters from the first result row. If the procedure returns
                    ' no rows, only the plain completion message is shown.
                    If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                        Dim rr As DataRow = ds.Tables(0).Rows(0)
                        MessageBox.Show(
                            "Marcado en lote completado." & vbCrLf &
                            "Casables: " & Convert.ToString(rr("uniones_casables"), Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                            "Control insertadas: " & Convert.ToString(rr("filas_control_insertadas"), Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                            "Control actualizadas: " & Convert.ToString(rr("filas_control_actualizadas"), Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                            "WPS produccion actualizados: " & Convert.ToString(rr("filas_wps_produccion_actualizadas"), Globalization.CultureInfo.InvariantCulture),
                            "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Marcado en lote completado.", "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End Using
            End Using
            conex.CerrarConexion()
            ' After a successful batch, the unfiltered reload shows the new casable and pending
            ' totals.
            RefrescarTodo(sender, e)
        Catch ex As Exception
            MessageBox.Show("No se pudo marcar casables en lote: " & ex.Message, "No homologadas", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A null box text becomes an empty string before trimming. Whitespace-only input then falls
    ''' back to the default reason, so p_motivo is never empty.
    ''' </summary>
    Private Function ObtenerMotivoResolucion() As String
        Dim motivo As String = If(txtMotivo.Text, "").Trim()
        If motivo.Length = 0 Then motivo = "Homologacion WPS resuelta tras revalidacion."
        Return motivo
    End Function
End Class
