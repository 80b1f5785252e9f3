''' <summary>
''' Edits the list of blinds for one circuit in a grid and writes the changes back in a single save.
''' Load builds the grid and buttons, fills the Plano/Línea suggestions from the circuit's
''' isometrics, then loads the blinds that are not deleted. Each grid row keeps its database id in a
''' hidden column; rows added here leave that column empty. Removing a saved blind only queues its
''' id; the save pass sorts rows into inserts and updates, turns the queue into soft deletes and, on
''' success, reloads the grid. The public id fields must be set before the form loads, since every
''' query uses them.
''' </summary>
Public Class CircuitoCiegasForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Context ids passed to each Funciones instance and used to scope the queries; _auth_id also
    ''' records who created, inserted, retired or deleted a blind.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As Integer
    Public _id_cliente As Integer
    Public _id_circuito As Integer
    Public formllamador As Form

    Private grid As DataGridView
    Private ReadOnly _isosCircuito As New AutoCompleteStringCollection   ' cod_isometrico del circuito
    ''' <summary>
    ''' Maps an isometric code to its id, ignoring case, so Plano/Línea text typed in any case still
    ''' links the blind to an isometric on save; when several ids share a code, the first one loaded
    ''' wins.
    ''' </summary>
    Private ReadOnly _dicIsoId As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Ids of saved blinds the user removed from the grid; they become soft deletes only on save,
    ''' and each reload clears them.
    ''' </summary>
    Private ReadOnly _idsEliminar As New List(Of Integer)

    Private Sub CircuitoCiegasForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim x As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The title uses the circuit's nomenclatura and falls back to its code when nomenclatura
        ' is null or only spaces.
        Dim nomCirc As String = x.Consulta_string("SELECT IFNULL(NULLIF(TRIM(nomenclatura),''), cod_circuito) AS n FROM gstpr_wm_circuitos WHERE id_circuito = " & _id_circuito, "n")
        Me.Text = "Blind List (BCS 01) — " & nomCirc
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(1150, 560)
        Me.MinimumSize = New Size(860, 380)

        ' Three stacked rows: the grid takes all remaining height, the buttons a fixed 46 pixels
        ' and the help text 24.
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))

        grid = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersWidth = 26, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None, .SelectionMode = DataGridViewSelectionMode.CellSelect}
        ' Columns must exist before the loaders run, because every cell is addressed by column
        ' name.
        CrearColumnas()
        AddHandler grid.EditingControlShowing, AddressOf Grid_EditingControlShowing

        Dim fp As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(2)}
        Dim btnAnadir As New Button With {.Text = "Añadir ciega", .Width = 110, .Height = 34}
        Dim btnEliminar As New Button With {.Text = "Quitar fila", .Width = 100, .Height = 34}
        Dim btnFIns As New Button With {.Text = "Insertada hoy", .Width = 110, .Height = 34}
        Dim btnFRet As New Button With {.Text = "Retirada hoy", .Width = 110, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "GUARDAR", .Width = 130, .Height = 34, .Font = New Font(Me.Font, FontStyle.Bold)}
        AddHandler btnAnadir.Click, AddressOf OnAnadir
        AddHandler btnEliminar.Click, AddressOf OnEliminar
        AddHandler btnFIns.Click, Sub(s As Object, ev As EventArgs) MarcarFecha("colInsertada")
        AddHandler btnFRet.Click, Sub(s As Object, ev As EventArgs) MarcarFecha("colRetirada")
        AddHandler btnGuardar.Click, AddressOf OnGuardar
        fp.Controls.AddRange(New Control() {btnAnadir, btnEliminar, btnFIns, btnFRet, btnGuardar})

        Dim lblAyuda As New Label With {.Dock = DockStyle.Fill, .Text = "Plano/Línea admite texto libre con sugerencias de los ISOs del circuito. Fechas en dd/mm/aaaa.", .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleLeft}

        tlp.Controls.Add(grid, 0, 0)
        tlp.Controls.Add(fp, 0, 1)
        tlp.Controls.Add(lblAyuda, 0, 2)
        Me.Controls.Add(tlp)

        CargarIsosCircuito()
        CargarCiegas()
    End Sub

    ''' <summary>
    ''' The hidden colId, colEIns and colERet hold the row's database id and the user ids recorded
    ''' for insertion and retirement; they round-trip so a save keeps the original users.
    ''' </summary>
    Private Sub CrearColumnas()
        grid.Columns.Clear()
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colId", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colEIns", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colERet", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colNum", .HeaderText = "Nº", .Width = 60})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colPlano", .HeaderText = "Plano / Línea", .Width = 210})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colMedida", .HeaderText = "Medida", .Width = 65})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colRating", .HeaderText = "Rating", .Width = 65})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colEspReq", .HeaderText = "Esp. req.", .Width = 75})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colEspReal", .HeaderText = "Esp. real", .Width = 75})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colJunta", .HeaderText = "Junta", .Width = 110})
        Dim combo As New DataGridViewComboBoxColumn With {.Name = "colTitularidad", .HeaderText = "Titularidad", .Width = 105, .FlatStyle = FlatStyle.Flat, .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing}
        combo.Items.AddRange(New Object() {"PROPIO", "COMPARTIDO"})
        grid.Columns.Add(combo)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colEmpresa", .HeaderText = "Empresa (si compartido)", .Width = 150})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colInsertada", .HeaderText = "Insertada", .Width = 85})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colRetirada", .HeaderText = "Retirada", .Width = 85})
        ' Rearmado is display only: the save pass never sends f_rearmado, so this form never
        ' changes it.
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colRearmado", .HeaderText = "Rearmado", .Width = 85, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colObs", .HeaderText = "Observaciones", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
    End Sub

    ''' <summary>
    ''' Collects the isometric codes reached through the circuit's joints, using the join SQL that
    ''' CircuitoSpoolAsignacion builds for aliases c and trm; the query relies on that join exposing
    ''' alias u. Blank codes are skipped. Both collections are cleared first, so a repeat call does
    ''' not pile up entries.
    ''' </summary>
    Private Sub CargarIsosCircuito()
        Dim x As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim joinU As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
        Dim dt As DataTable = x.Consulta_datatable("SELECT DISTINCT i.id_isometrico, i.cod_isometrico" & vbCrLf &
                                                   "FROM gstpr_wm_circuitos c" & vbCrLf &
                                                   joinU & vbCrLf &
                                                   "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL" & vbCrLf &
                                                   "WHERE c.id_circuito = " & _id_circuito & vbCrLf &
                                                   "ORDER BY i.cod_isometrico")
        _isosCircuito.Clear()
        _dicIsoId.Clear()
        For Each dr As DataRow In dt.Rows
            Dim cod As String = Convert.ToString(dr("cod_isometrico"))
            If cod <> "" Then
                _isosCircuito.Add(cod)
                If Not _dicIsoId.ContainsKey(cod) Then _dicIsoId.Add(cod, Convert.ToInt32(dr("id_isometrico")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database and forgets queued removals, so it also serves as the
    ''' refresh after saving. Nulls become empty strings, a missing titularidad shows as PROPIO, and
    ''' dates appear as dd/MM/yyyy, the form ParseFecha reads back.
    ''' </summary>
    Private Sub CargarCiegas()
        Dim x As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The ORDER BY strips the TB prefix and sorts the rest as a number, so TB10 follows TB9
        ' rather than TB1; equal numbers fall back to id order.
        Dim dt As DataTable = x.Consulta_datatable("SELECT id_circ_ciega, num_ciega, plano_linea, medida, rating, espesor_requerido, espesor_real, junta," & vbCrLf &
                                                   "       IFNULL(titularidad,'PROPIO') AS titularidad, IFNULL(empresa_rearme,'') AS empresa_rearme," & vbCrLf &
                                                   "       f_insertada, e_insertada, f_retirada, e_retirada, f_rearmado, observaciones" & vbCrLf &
                                                   "FROM DodoM_circuitos_ciegas" & vbCrLf &
                                                   "WHERE f_eliminar IS NULL AND id_circuito = " & _id_circuito & vbCrLf &
                                                   "ORDER BY CAST(REPLACE(UPPER(num_ciega),'TB','') AS UNSIGNED), id_circ_ciega")
        grid.Rows.Clear()
        _idsEliminar.Clear()
        For Each dr As DataRow In dt.Rows
            Dim idx As Integer = grid.Rows.Add()
            Dim r As DataGridViewRow = grid.Rows(idx)
            r.Cells("colId").Value = dr("id_circ_ciega")
            r.Cells("colEIns").Value = If(IsDBNull(dr("e_insertada")), "", dr("e_insertada").ToString)
            r.Cells("colERet").Value = If(IsDBNull(dr("e_retirada")), "", dr("e_retirada").ToString)
            r.Cells("colNum").Value = dr("num_ciega")
            r.Cells("colPlano").Value = If(IsDBNull(dr("plano_linea")), "", dr("plano_linea"))
            r.Cells("colMedida").Value = If(IsDBNull(dr("medida")), "", dr("medida"))
            r.Cells("colRating").Value = If(IsDBNull(dr("rating")), "", dr("rating"))
            r.Cells("colEspReq").Value = If(IsDBNull(dr("espesor_requerido")), "", dr("espesor_requerido"))
            r.Cells("colEspReal").Value = If(IsDBNull(dr("espesor_real")), "", dr("espesor_real"))
            r.Cells("colJunta").Value = If(IsDBNull(dr("junta")), "", dr("junta"))
            r.Cells("colTitularidad").Value = Convert.ToString(dr("titularidad"))
            r.Cells("colEmpresa").Value = Convert.ToString(dr("empresa_rearme"))
            r.Cells("colInsertada").Value = If(IsDBNull(dr("f_insertada")), "", Convert.ToDateTime(dr("f_insertada")).ToString("dd/MM/yyyy"))
            r.Cells("colRetirada").Value = If(IsDBNull(dr("f_retirada")), "", Convert.ToDateTime(dr("f_retirada")).ToString("dd/MM/yyyy"))
            r.Cells("colRearmado").Value = If(IsDBNull(dr("f_rearmado")), "", Convert.ToDateTime(dr("f_rearmado")).ToString("dd/MM/yyyy"))
            r.Cells("colObs").Value = If(IsDBNull(dr("observaciones")), "", dr("observaciones"))
        Next
    End Sub

    ''' <summary>
    ''' The grid reuses one editing TextBox for every text cell, so autocomplete is turned on only
    ''' for Plano/Línea and explicitly turned off everywhere else. Without the Else, suggestions
    ''' would stay active in other columns after a Plano edit. The Titularidad combo supplies a
    ''' ComboBox, so TryCast fails and nothing changes.
    ''' </summary>
    Private Sub Grid_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
        Dim tb As TextBox = TryCast(e.Control, TextBox)
        If tb Is Nothing Then Exit Sub
        If grid.CurrentCell IsNot Nothing AndAlso grid.Columns(grid.CurrentCell.ColumnIndex).Name = "colPlano" Then
            tb.AutoCompleteMode = AutoCompleteMode.Suggest
            tb.AutoCompleteSource = AutoCompleteSource.CustomSource
            tb.AutoCompleteCustomSource = _isosCircuito
        Else
            tb.AutoCompleteMode = AutoCompleteMode.None
        End If
    End Sub

    ''' <summary>
    ''' Proposes the next number from the highest numeric part of the existing numbers, after
    ''' removing TB in any case. For example, TB3, tb7 and a free label X give a maximum of 7, so
    ''' the new row is TB8; an empty grid gives TB1. The new row then opens for editing on
    ''' Plano/Línea.
    ''' </summary>
    Private Sub OnAnadir(sender As Object, e As EventArgs)
        Dim nMax As Integer = 0
        For Each r As DataGridViewRow In grid.Rows
            Dim n As Integer
            If Integer.TryParse(Convert.ToString(r.Cells("colNum").Value).ToUpperInvariant.Replace("TB", "").Trim, n) AndAlso n > nMax Then nMax = n
        Next
        Dim idx As Integer = grid.Rows.Add()
        grid.Rows(idx).Cells("colNum").Value = "TB" & (nMax + 1)
        grid.CurrentCell = grid.Rows(idx).Cells("colPlano")
        grid.BeginEdit(True)
    End Sub

    ''' <summary>
    ''' A row with a database id asks for confirmation and queues the id; declining leaves the row
    ''' in place. A row added in this session has no id and is removed without asking, since nothing
    ''' in the database needs deleting.
    ''' </summary>
    Private Sub OnEliminar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing Then Exit Sub
        Dim id = grid.CurrentRow.Cells("colId").Value
        If id IsNot Nothing AndAlso Not IsDBNull(id) AndAlso Convert.ToString(id) <> "" Then
            If MsgBox("¿Eliminar la ciega " & Convert.ToString(grid.CurrentRow.Cells("colNum").Value) & "? Se aplicará al guardar.", vbYesNo) = vbYes Then
                _idsEliminar.Add(Convert.ToInt32(id))
            Else
                Exit Sub
            End If
        End If
        grid.Rows.Remove(grid.CurrentRow)
    End Sub

    ''' <summary>
    ''' Writes today's date into the given column of every row touched by the selection; several
    ''' selected cells in one row just rewrite the same value. With nothing selected, the current
    ''' row is used instead.
    ''' </summary>
    Private Sub MarcarFecha(nombreCol As String)
        Dim hoy As String = Date.Now.ToString("dd/MM/yyyy")
        For Each cel As DataGridViewCell In grid.SelectedCells
            grid.Rows(cel.RowIndex).Cells(nombreCol).Value = hoy
        Next
        If grid.SelectedCells.Count = 0 AndAlso grid.CurrentRow IsNot Nothing Then grid.CurrentRow.Cells(nombreCol).Value = hoy
    End Sub

    ''' <summary>
    ''' Empty or blank text is valid and yields DBNull, which clears the date. Other text is parsed
    ''' with Spanish culture, so the day comes before the month, and comes back as a yyyy-MM-dd
    ''' string. False means the text is not a date, and valor stays DBNull.
    ''' </summary>
    Private Function ParseFecha(texto As String, ByRef valor As Object) As Boolean
        valor = DBNull.Value
        Dim t As String = If(texto, "").Trim
        If t = "" Then Return True
        Dim d As Date
        If Date.TryParse(t, Globalization.CultureInfo.GetCultureInfo("es-ES"), Globalization.DateTimeStyles.None, d) Then
            valor = d.ToString("yyyy-MM-dd")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Any value other than COMPARTIDO, including an empty cell, is saved as PROPIO.
    ''' </summary>
    Private Shared Function TitularidadDeFila(row As DataGridViewRow) As String
        Dim t As String = Convert.ToString(row.Cells("colTitularidad").Value).Trim.ToUpperInvariant
        Return If(t = "COMPARTIDO", "COMPARTIDO", "PROPIO")
    End Function

    ''' <summary>
    ''' A company is kept only for shared blinds; text left in Empresa on a PROPIO row is saved as
    ''' empty.
    ''' </summary>
    Private Shared Function EmpresaDeFila(row As DataGridViewRow) As String
        If TitularidadDeFila(row) <> "COMPARTIDO" Then Return ""
        Return Convert.ToString(row.Cells("colEmpresa").Value).Trim
    End Function

    ''' <summary>
    ''' Builds one Hashtable of column values per row and files it as an insert or an update,
    ''' depending on whether the hidden id is empty. It then adds soft-delete records for the queued
    ''' removals. Every date is checked before any write, so one invalid date cancels the whole save
    ''' with nothing stored.
    ''' </summary>
    Private Sub OnGuardar(sender As Object, e As EventArgs)
        Dim x As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Commits the cell being edited, so its typed value is part of the save.
        grid.EndEdit()
        Dim lInsertar As New List(Of Hashtable)
        Dim lActualizar As New List(Of Hashtable)
        For Each row As DataGridViewRow In grid.Rows
            Dim numc As String = Convert.ToString(row.Cells("colNum").Value).Trim
            ' Rows with a blank number are skipped: they are neither inserted nor updated.
            If numc = "" Then Continue For
            Dim vIns As Object = Nothing, vRet As Object = Nothing
            If Not ParseFecha(Convert.ToString(row.Cells("colInsertada").Value), vIns) Then
                MsgBox("Fecha insertada no válida en la ciega " & numc & ". Proceso cancelado.") : Exit Sub
            End If
            If Not ParseFecha(Convert.ToString(row.Cells("colRetirada").Value), vRet) Then
                MsgBox("Fecha retirada no válida en la ciega " & numc & ". Proceso cancelado.") : Exit Sub
            End If
            Dim plano As String = Convert.ToString(row.Cells("colPlano").Value).Trim
            Dim idIso As Object = DBNull.Value
            ' Plano text that matches one of the circuit's isometric codes links the blind to it;
            ' free text leaves the id null.
            If _dicIsoId.ContainsKey(plano) Then idIso = _dicIsoId(plano)
            Dim eIns As Object = DBNull.Value, eRet As Object = DBNull.Value
            Dim ti As String = Convert.ToString(row.Cells("colEIns").Value), tr2 As String = Convert.ToString(row.Cells("colERet").Value)
            ' The recorded user is kept when one exists, set to the current user when a date
            ' appears for the first time, and cleared along with the date. For example, an empty
            ' colEIns with a new date gives _auth_id, while a stored id stays as it is.
            If Not IsDBNull(vIns) Then eIns = If(ti <> "", CInt(ti), _auth_id)
            If Not IsDBNull(vRet) Then eRet = If(tr2 <> "", CInt(tr2), _auth_id)
            Dim h As New Hashtable From {
                {"num_ciega", numc},
                {"id_isometrico", idIso},
                {"plano_linea", plano},
                {"medida", Convert.ToString(row.Cells("colMedida").Value).Trim},
                {"rating", Convert.ToString(row.Cells("colRating").Value).Trim},
                {"espesor_requerido", Convert.ToString(row.Cells("colEspReq").Value).Trim},
                {"espesor_real", Convert.ToString(row.Cells("colEspReal").Value).Trim},
                {"junta", Convert.ToString(row.Cells("colJunta").Value).Trim},
                {"titularidad", TitularidadDeFila(row)},
                {"empresa_rearme", EmpresaDeFila(row)},
                {"f_insertada", vIns},
                {"e_insertada", eIns},
                {"f_retirada", vRet},
                {"e_retirada", eRet},
                {"observaciones", Convert.ToString(row.Cells("colObs").Value).Trim}}
            Dim idc = row.Cells("colId").Value
            ' Rows without an id are new and receive the circuit and a creation stamp; the others
            ' carry their id as the update key.
            If idc Is Nothing OrElse IsDBNull(idc) OrElse Convert.ToString(idc) = "" Then
                h.Add("id_circuito", _id_circuito)
                h.Add("e_crear", _auth_id)
                h.Add("f_crear", Now)
                lInsertar.Add(h)
            Else
                h.Add("id_circ_ciega", Convert.ToInt32(idc))
                lActualizar.Add(h)
            End If
        Next
        Dim lEliminar As New List(Of Hashtable)
        For Each id As Integer In _idsEliminar
            ' Removal is a soft delete: the record gets the deleting user and time, and the
            ' reload's f_eliminar IS NULL filter then hides it.
            lEliminar.Add(New Hashtable From {{"id_circ_ciega", id}, {"e_eliminar", _auth_id}, {"f_eliminar", Now}})
        Next
        Dim ok As Boolean = True
        ' Only the insert result sets ok; the updates and soft deletes run when the insert did not
        ' return -1 or had nothing to insert.
        If lInsertar.Count > 0 AndAlso x.insert_multiple_tabla(lInsertar, "DodoM_circuitos_ciegas") = -1 Then ok = False
        Dim dtAux As New DataTable
        If ok AndAlso lActualizar.Count > 0 Then x.update_multiple_tabla(lActualizar, "DodoM_circuitos_ciegas", "id_circ_ciega", dtAux)
        If ok AndAlso lEliminar.Count > 0 Then x.update_multiple_tabla(lEliminar, "DodoM_circuitos_ciegas", "id_circ_ciega", dtAux)
        If ok Then
            MsgBox("Blind list guardada correctamente.")
            ' Reloading fetches the ids of newly inserted rows, so a second save updates them
            ' instead of inserting again, and it empties the removal queue. On failure the grid
            ' and the queue stay as they were, ready for another try.
            CargarCiegas()
        Else
            MsgBox("Se ha producido un error al guardar, revise los datos.")
        End If
    End Sub
End Class
