' A dialog that loads a circuit's non-deleted blind discs into a grid and lets the user tick which
' were re-armed on one date. The constructor builds the controls, and Cargar fills the grid when
' the form is first shown. Every tick change runs ActualizarResumen, which counts the own discs
' still unticked to show whether the re-arm is complete. OnGuardar writes back only the rows whose
' tick differs from what was loaded, then reports through HuboCambios whether any database row
' changed. The shared PropiosSinRearmar applies the completeness rule straight against the
' database, without opening the form.
Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' Ventana de rearme de discos ciegos de un circuito.
''' Marca los discos rearmados en una fecha. El rearme queda anotado aunque el
''' circuito no se pueda liberar.
'''
''' REGLA: un circuito solo se LIBERA si ha tenido REARME COMPLETO.
'''   Si tras guardar quedan discos PROPIOS sin marcar, el circuito NO se libera
'''   (trabajo pendiente). Si todos los propios quedan rearmados, el rearme es completo.
'''   Los discos de terceros (COMPARTIDO) no bloquean la liberación: su rearme es de
'''   la otra empresa.
''' </summary>
Public Class CircuitoRearmeForm
    Inherits Form

    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As String
    Private ReadOnly _idCircuito As Integer
    ''' <summary>
    ''' Stored in id_circ_fechas_datos when a disc is marked; a value of zero or less is written as
    ''' NULL instead.
    ''' </summary>
    Private ReadOnly _idFechaDato As Integer
    ''' <summary>
    ''' Holds only the date part (the constructor truncates it), so the stored f_rearmado carries no
    ''' time of day.
    ''' </summary>
    Private ReadOnly _fecha As Date

    Private grid As DataGridView
    Private lbEstado As Label
    Private lbCabecera As Label
    Private btGuardar As Button
    Private btTodos As Button

    ''' <summary>
    ''' Set only at the end of a save in which no command failed; it stays False after Cancelar or a
    ''' failed save.
    ''' </summary>
    Private _HuboCambios As Boolean
    Public ReadOnly Property HuboCambios As Boolean
        Get
            Return _HuboCambios
        End Get
    End Property

    Public Sub New(ByVal asunto As Integer, ByVal authId As String,
                   ByVal idCircuito As Integer, ByVal idFechaDato As Integer, ByVal fecha As Date)
        _asunto = asunto
        _authId = authId
        _idCircuito = idCircuito
        _idFechaDato = idFechaDato
        _fecha = fecha.Date
        ConstruirUi()
        ' Cargar runs once, when the form is first displayed, rather than inside the constructor.
        AddHandler Me.Shown, AddressOf Cargar
    End Sub

    Private Sub ConstruirUi()
        Me.Text = "Rearme de discos ciegos · " & _fecha.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(900, 560)
        Me.MinimumSize = New Size(700, 400)

        lbCabecera = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 40,
            .Padding = New Padding(8, 6, 8, 0),
            .Text = "Marca los discos rearmados en esta fecha. Los COMPARTIDOS no bloquean la liberación: su rearme es de la otra empresa."
        }

        grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        PorcentajeEndGridEstilo.AplicarPielGrid(grid)
        ' This hidden column carries id_circ_ciega, which OnGuardar uses as the key of each
        ' UPDATE.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colId", .Visible = False})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "colRearmado", .HeaderText = "Rearmado", .FillWeight = 55})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colNum", .HeaderText = "Nº", .ReadOnly = True, .FillWeight = 45})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colPlano", .HeaderText = "Plano / Línea", .ReadOnly = True, .FillWeight = 170})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colTit", .HeaderText = "Titularidad", .ReadOnly = True, .FillWeight = 80})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colEmpresa", .HeaderText = "Empresa", .ReadOnly = True, .FillWeight = 110})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colInsertada", .HeaderText = "Insertada", .ReadOnly = True, .FillWeight = 70})
        ' OnGuardar treats an empty cell here as "not re-armed before", so this text is the loaded
        ' state that each tick is compared against.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colYa", .HeaderText = "Rearmado el", .ReadOnly = True, .FillWeight = 75})
        AddHandler grid.CellFormatting, AddressOf PintarTitularidad
        ' A checkbox cell only raises CellValueChanged once its edit is committed. Committing as
        ' soon as the cell turns dirty makes the summary refresh on every click rather than when
        ' the user leaves the cell.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
        AddHandler grid.CellValueChanged, AddressOf ActualizarResumen

        Dim panelBotones = New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(0, 8, 8, 0)
        }
        btGuardar = New Button() With {.Text = "Guardar", .Width = 110, .Height = 30}
        AddHandler btGuardar.Click, AddressOf OnGuardar
        Dim btCancelar = New Button() With {.Text = "Cancelar", .Width = 100, .Height = 30}
        AddHandler btCancelar.Click, Sub() Close()
        btTodos = New Button() With {.Text = "Marcar propios", .Width = 130, .Height = 30}
        AddHandler btTodos.Click, AddressOf OnMarcarPropios
        panelBotones.Controls.AddRange({btGuardar, btCancelar, btTodos})

        lbEstado = New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 24,
            .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "  "
        }

        ' Orden de acoplado: el Fill se añade primero para que ocupe el hueco que
        ' dejan los controles pegados a los bordes, que se añaden después.
        Me.Controls.Add(grid)
        Me.Controls.Add(lbEstado)
        Me.Controls.Add(panelBotones)
        Me.Controls.Add(lbCabecera)
    End Sub

    Private Sub Cargar()
        Dim funciones As New Funciones(CStr(_asunto), _authId, "0")
        ' A NULL titularidad is read as PROPIO. The ordering strips the TB prefix and sorts
        ' numerically, so TB2 comes before TB10; id_circ_ciega breaks ties.
        Dim sql As String = "SELECT id_circ_ciega, num_ciega, IFNULL(plano_linea,'') AS plano_linea,
                    IFNULL(titularidad,'PROPIO') AS titularidad, IFNULL(empresa_rearme,'') AS empresa_rearme,
                    f_insertada, f_rearmado
             FROM DodoM_circuitos_ciegas
             WHERE f_eliminar IS NULL AND id_circuito = " & _idCircuito.ToString(CultureInfo.InvariantCulture) & "
             ORDER BY CAST(REPLACE(UPPER(num_ciega),'TB','') AS UNSIGNED), id_circ_ciega"
        Dim dt = funciones.Consulta_datatable(sql)

        ' Clearing first keeps a repeated load from duplicating rows.
        grid.Rows.Clear()
        For Each fila As DataRow In dt.Rows
            Dim idx As Integer = grid.Rows.Add()
            Dim r = grid.Rows(idx)
            r.Cells("colId").Value = fila("id_circ_ciega")
            ' The box starts ticked exactly when the disc already has a stored re-arm date.
            r.Cells("colRearmado").Value = Not IsDBNull(fila("f_rearmado"))
            r.Cells("colNum").Value = Convert.ToString(fila("num_ciega"))
            r.Cells("colPlano").Value = Convert.ToString(fila("plano_linea"))
            r.Cells("colTit").Value = Convert.ToString(fila("titularidad"))
            r.Cells("colEmpresa").Value = Convert.ToString(fila("empresa_rearme"))
            r.Cells("colInsertada").Value = If(IsDBNull(fila("f_insertada")), "", Convert.ToDateTime(fila("f_insertada")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            r.Cells("colYa").Value = If(IsDBNull(fila("f_rearmado")), "", Convert.ToDateTime(fila("f_rearmado")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
        Next
        ActualizarResumen()
    End Sub

    ' Los discos de terceros (COMPARTIDO) no son "propios": van en gris y
    ' no cuentan para liberar el circuito (no es trabajo nuestro).
    Private Sub PintarTitularidad(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Formatting also fires for the header row, which has index -1 and no data cells.
        If e.RowIndex < 0 Then Exit Sub
        Dim tipo = Convert.ToString(grid.Rows(e.RowIndex).Cells("colTit").Value)
        ' The comparison ignores case, like the UPPER used in PropiosSinRearmar.
        If String.Equals(tipo, "COMPARTIDO", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.BackColor = Color.FromArgb(240, 240, 240)
            e.CellStyle.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Ticks every row that is not COMPARTIDO and never unticks anything; third-party rows keep
    ''' whatever state they had.
    ''' </summary>
    Private Sub OnMarcarPropios(sender As Object, e As EventArgs)
        For Each r As DataGridViewRow In grid.Rows
            If Not String.Equals(Convert.ToString(r.Cells("colTit").Value), "COMPARTIDO", StringComparison.OrdinalIgnoreCase) Then
                r.Cells("colRearmado").Value = True
            End If
        Next
        ActualizarResumen()
    End Sub

    Private Sub ActualizarResumen()
        Dim propios = 0 : Dim compartidos = 0 : Dim marcados = 0
        For Each r As DataGridViewRow In grid.Rows
            ' An empty cell value counts as unticked. A ticked row is counted as marked whatever
            ' its titularidad, so the three counters never overlap. Example: five rows with three
            ' ticked, one COMPARTIDO unticked and one own unticked give 3 marked, 1 own pending
            ' and 1 third-party pending, shown in red.
            If CBool(If(r.Cells("colRearmado").Value, False)) Then
                marcados += 1
            ElseIf String.Equals(Convert.ToString(r.Cells("colTit").Value), "COMPARTIDO", StringComparison.OrdinalIgnoreCase) Then
                compartidos += 1
            Else
                propios += 1
            End If
        Next
        ' Only unticked own discs decide the badge, so a grid with no rows or only COMPARTIDO
        ' pending shows a complete re-arm.
        Dim estadoBadge = If(propios > 0, "REARMADO PARCIAL · no libera", "REARME COMPLETO · libera")
        lbEstado.Text = "  " & marcados.ToString(CultureInfo.InvariantCulture) & " marcados · " &
                        propios.ToString(CultureInfo.InvariantCulture) & " propios pendientes · " &
                        compartidos.ToString(CultureInfo.InvariantCulture) & " de terceros pendientes  ·  " &
                        estadoBadge
        lbEstado.ForeColor = If(propios > 0, Color.Firebrick, Color.SeaGreen)
    End Sub

    Private Sub OnGuardar(sender As Object, e As EventArgs)
        Dim conex As New Conexion(Nothing)
        Try
            conex.AbrirConexion(True)
            Dim cambios As Integer = 0
            For Each r As DataGridViewRow In grid.Rows
                Dim idCiega As Integer = Convert.ToInt32(r.Cells("colId").Value, CultureInfo.InvariantCulture)
                Dim marcado As Boolean = CBool(If(r.Cells("colRearmado").Value, False))
                Dim yaAntes As Boolean = Not String.IsNullOrEmpty(Convert.ToString(r.Cells("colYa").Value))
                ' Unchanged rows are skipped, so a disc that was already re-armed and stays ticked
                ' keeps its original date and author rather than taking _fecha.
                If marcado = yaAntes Then Continue For
                Dim sql As String
                If marcado Then
                    sql = "UPDATE DodoM_circuitos_ciegas
                              SET f_rearmado = @f, e_rearmado = @e, id_circ_fechas_datos = @h
                            WHERE id_circ_ciega = @id AND f_eliminar IS NULL"
                Else
                    ' Unticking clears the date, the author and the link to the date record all
                    ' together.
                    sql = "UPDATE DodoM_circuitos_ciegas
                              SET f_rearmado = NULL, e_rearmado = NULL, id_circ_fechas_datos = NULL
                            WHERE id_circ_ciega = @id AND f_eliminar IS NULL"
                End If
                ' Both statements also require f_eliminar IS NULL, so a disc deleted after loading
                ' matches no row and adds nothing to the change count.
                Using cmd As New MySqlCommand(sql, conex.conexion)
                    cmd.Parameters.AddWithValue("@id", idCiega)
                    If marcado Then
                        cmd.Parameters.AddWithValue("@f", _fecha)
                        ' The author is stored only when the authentication id parses as an
                        ' integer; otherwise the column gets NULL.
                        cmd.Parameters.AddWithValue("@e", If(Integer.TryParse(_authId, Nothing), CType(CInt(_authId), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@h", If(_idFechaDato > 0, CType(_idFechaDato, Object), DBNull.Value))
                    End If
                    ' ExecuteNonQuery returns the number of affected rows, so cambios counts the
                    ' rows actually written, not the rows that were ticked.
                    cambios += cmd.ExecuteNonQuery()
                End Using
            Next
            _HuboCambios = cambios > 0
            ' The dialog returns OK even when nothing was written; callers must read HuboCambios
            ' to know whether anything changed.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar el rearme: " & ex.Message, Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on both success and failure, so the connection is released either way.
            conex.CerrarConexion()
        End Try
    End Sub

    ''' <summary>Cuenta los discos PROPIOS insertados (f_insertada) que no llevan aún fecha de
    ''' rearme (f_rearmado). Si queda alguno, el circuito tiene trabajo pendiente y no
    ''' tiene REARME COMPLETO. Los COMPARTIDOS (terceros) no entran: su rearme no es de
    ''' nuestra empresa.</summary>
    Public Shared Function PropiosSinRearmar(ByVal asunto As Integer, ByVal authId As String,
                                             ByVal idCircuito As Integer) As Integer
        ' A circuit id of zero or less returns 0 without querying the database.
        If idCircuito <= 0 Then Return 0
        Dim funciones As New Funciones(CStr(asunto), authId, "0")
        ' Unlike the grid summary, this count only includes discs with an insertion date
        ' (f_insertada). A NULL titularidad again counts as own.
        Dim s As String = funciones.Consulta_string(
            "SELECT COUNT(*) AS n FROM DodoM_circuitos_ciegas
              WHERE f_eliminar IS NULL AND id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture) & "
                AND f_insertada IS NOT NULL
                AND UPPER(IFNULL(titularidad,'PROPIO')) <> 'COMPARTIDO'
                AND f_rearmado IS NULL", "n")
        Dim n As Integer = 0
        ' If the result cannot be parsed, n stays 0, which reads as nothing pending.
        Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function
End Class
