' Lets the user edit the sections of the template for one level in a grid.
' DocumentoDosierIndice.CargarEnNivel loads the sections into a DataTable that is bound to the
' grid, and the add, delete and move buttons change only that table. Guardar then writes every row
' with GuardarSeccion and deletes the loaded sections that no longer have a row. It then calls
' ReordenarSecciones with the returned ids and reloads the template. _indice keeps the last loaded
' snapshot that the save compares against, and _modificado tracks unsaved changes for the close
' prompt.
Imports System.Globalization

''' <summary>
''' Editor de la plantilla propia de un nivel (tenor / línea de negocio /
''' dossier tipo). Reutiliza DocumentoDosierIndice.CargarEnNivel y
''' GuardarSeccion/ReordenarSecciones.
''' </summary>
Partial Public Class DlgDosierPlantilla
    Inherits Form

    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer
    ''' <summary>
    ''' Passed to CargarEnNivel to choose which level's own template is edited.
    ''' </summary>
    Private ReadOnly _nivel As DocumentoDosierIndice.NivelPlantilla
    ''' <summary>
    ''' Last loaded template, or Nothing when the level has none, in which case Guardar refuses. Its
    ''' Secciones list is the baseline OnGuardar uses to find deleted sections, so only Cargar
    ''' replaces it.
    ''' </summary>
    Private _indice As DocumentoDosierIndice

    ''' <summary>
    ''' Set by cell edits and by every button that changes rows, and cleared by Cargar. OnCerrar is
    ''' the only place that reads it.
    ''' </summary>
    Private _modificado As Boolean

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer, nivel As DocumentoDosierIndice.NivelPlantilla)
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
        _nivel = nivel
        ' InicializarUi must run first because Cargar writes to _lbl and _dgv, which it creates.
        InicializarUi()
        Cargar()
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Plantilla del dosier"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = True
        Me.Width = 980
        Me.Height = 560
        Me.Font = New Font("Segoe UI", 9)

        Dim tlp = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(8)}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))

        _lbl = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        tlp.Controls.Add(_lbl, 0, 0)

        _dgv = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .RowHeadersVisible = False,
            .EditMode = DataGridViewEditMode.EditOnEnter
        }
        ' Binding in Cargar can also raise this event, which is why Cargar clears the flag after
        ' setting DataSource.
        AddHandler _dgv.CellValueChanged, Sub() _modificado = True
        ' A checkbox cell normally commits its value only when focus leaves it. Committing as soon
        ' as it turns dirty makes CellValueChanged fire on the click itself, so the change is
        ' flagged at once.
        AddHandler _dgv.CurrentCellDirtyStateChanged, Sub()
                                                          If _dgv.IsCurrentCellDirty AndAlso TypeOf _dgv.CurrentCell Is DataGridViewCheckBoxCell Then
                                                              _dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End If
                                                      End Sub
        tlp.Controls.Add(_dgv, 0, 1)

        Dim flp = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 4, 0, 0)}
        flp.Controls.Add(Boton("Añadir apartado", AddressOf OnAnadir))
        flp.Controls.Add(Boton("Eliminar", AddressOf OnEliminar))
        flp.Controls.Add(Boton("Subir", AddressOf OnSubir))
        flp.Controls.Add(Boton("Bajar", AddressOf OnBajar))
        flp.Controls.Add(Boton("Guardar", AddressOf OnGuardar))
        flp.Controls.Add(Boton("Cerrar", AddressOf OnCerrar))
        tlp.Controls.Add(flp, 0, 2)

        Me.Controls.Add(tlp)
    End Sub

    Private Shared Function Boton(texto As String, handler As EventHandler) As Button
        Dim b = New Button() With {.Text = texto, .AutoSize = True, .Margin = New Padding(0, 0, 8, 0), .Height = 28, .FlatStyle = FlatStyle.System}
        AddHandler b.Click, handler
        Return b
    End Function

    Private Sub Cargar()
        Dim f = New Funciones(_asunto.ToString(CultureInfo.InvariantCulture), _authId.ToString(CultureInfo.InvariantCulture), _idCliente.ToString(CultureInfo.InvariantCulture))
        ' A Nothing result leaves the grid unbound, so Tabla returns Nothing and every row action
        ' does nothing.
        _indice = DocumentoDosierIndice.CargarEnNivel(f, "DOSSIER_CALIDAD", _asunto, _idCliente, _nivel)
        If _indice Is Nothing Then
            _lbl.Text = "No hay plantilla en este nivel."
            _dgv.DataSource = Nothing
            Return
        End If
        ' The listed origen values are only a hint in the label; the column is free text and this
        ' form does not check it.
        _lbl.Text = "Editando plantilla de " & _indice.NivelTexto & " · " & _indice.Nombre & " · id " & _indice.Id &
                    "  |  origen: GENERAR / UPLOAD / VACIO"

        ' Rows.Add below and in OnAnadir fills these columns by position, so the value order there
        ' must follow this column order.
        Dim dt As New DataTable()
        dt.Columns.Add("id_dosier_seccion", GetType(Integer))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("cod_seccion", GetType(String))
        dt.Columns.Add("titulo_indice", GetType(String))
        dt.Columns.Add("origen", GetType(String))
        dt.Columns.Add("cod_formato", GetType(String))
        dt.Columns.Add("cod_generador", GetType(String))
        dt.Columns.Add("cod_plantilla", GetType(String))
        dt.Columns.Add("id_tipo_fichero", GetType(Integer))
        dt.Columns.Add("standalone", GetType(Boolean))
        dt.Columns.Add("obligatorio", GetType(Boolean))

        For Each s As DocumentoDosierIndice.Seccion In _indice.Secciones
            ' The nullable file type is shown as 0, and FilaASeccion turns any value that is not
            ' positive back into Nothing.
            dt.Rows.Add(s.Id, s.Orden, s.Cod, s.Titulo, s.Origen, s.CodFormato, s.CodGenerador, s.CodPlantilla, If(s.IdTipoFichero, 0), s.Standalone, s.Obligatorio)
        Next

        _dgv.DataSource = dt
        ConfigurarColumnas()
        _modificado = False
    End Sub

    Private Sub ConfigurarColumnas()
        ' Columns are generated from the DataTable, and each Contains check keeps a missing column
        ' from throwing.
        If _dgv.Columns.Count = 0 Then
            Return
        End If
        If _dgv.Columns.Contains("id_dosier_seccion") Then
            _dgv.Columns("id_dosier_seccion").Visible = False
        End If
        If _dgv.Columns.Contains("orden") Then
            _dgv.Columns("orden").HeaderText = "Nº"
            _dgv.Columns("orden").FillWeight = 35
            ' Read-only because RenumerarOrdenes always rewrites it from the row position.
            _dgv.Columns("orden").ReadOnly = True
        End If
        If _dgv.Columns.Contains("cod_seccion") Then
            _dgv.Columns("cod_seccion").HeaderText = "Código"
        End If
        If _dgv.Columns.Contains("titulo_indice") Then
            _dgv.Columns("titulo_indice").HeaderText = "Título índice"
        End If
        If _dgv.Columns.Contains("origen") Then
            _dgv.Columns("origen").HeaderText = "Origen"
        End If
        If _dgv.Columns.Contains("cod_formato") Then
            _dgv.Columns("cod_formato").HeaderText = "Formato"
        End If
        If _dgv.Columns.Contains("cod_generador") Then
            _dgv.Columns("cod_generador").HeaderText = "Generador"
        End If
        If _dgv.Columns.Contains("cod_plantilla") Then
            _dgv.Columns("cod_plantilla").HeaderText = "Plantilla"
        End If
        If _dgv.Columns.Contains("id_tipo_fichero") Then
            _dgv.Columns("id_tipo_fichero").HeaderText = "Tipo fichero"
        End If
        If _dgv.Columns.Contains("standalone") Then
            _dgv.Columns("standalone").HeaderText = "A demanda"
        End If
        If _dgv.Columns.Contains("obligatorio") Then
            _dgv.Columns("obligatorio").HeaderText = "Oblig."
        End If
    End Sub

    Private Function Tabla() As DataTable
        Return TryCast(_dgv.DataSource, DataTable)
    End Function

    Private Sub OnAnadir(sender As Object, e As EventArgs)
        Dim dt = Tabla()
        If dt Is Nothing Then
            Return
        End If
        ' The new row goes after the highest existing orden: values 1, 2, 5 give 6, and an empty
        ' table gives 1.
        Dim maxOrden As Integer = 0
        For Each r As DataRow In dt.Rows
            Dim o As Integer
            If Integer.TryParse(Convert.ToString(r("orden")), o) AndAlso o > maxOrden Then
                maxOrden = o
            End If
        Next
        ' Id 0 marks a row with no stored section yet. On save, the id returned by GuardarSeccion
        ' replaces it.
        dt.Rows.Add(0, maxOrden + 1, "NUEVO", "Nuevo apartado", "VACIO", "", "", "", 0, False, False)
        _modificado = True
    End Sub

    Private Sub OnEliminar(sender As Object, e As EventArgs)
        If _dgv.CurrentRow Is Nothing Then
            Return
        End If
        Dim cod As String = Convert.ToString(_dgv.CurrentRow.Cells("cod_seccion").Value)
        ' The check is case-insensitive, so a code of "cover" is protected too.
        If String.Equals(cod, "COVER", StringComparison.OrdinalIgnoreCase) Then
            MsgBox("No se puede eliminar el Cover / Content Sheet.")
            Return
        End If
        If MsgBox("¿Eliminar el apartado '" & cod & "'?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
            Return
        End If
        ' The section stays in the database until Guardar. Renumbering closes the gap, so orden 1,
        ' 2, 3 becomes 1, 2 after the middle row is removed.
        _dgv.Rows.Remove(_dgv.CurrentRow)
        RenumerarOrdenes()
        _modificado = True
    End Sub

    Private Sub OnSubir(sender As Object, e As EventArgs)
        MoverFila(-1)
    End Sub

    Private Sub OnBajar(sender As Object, e As EventArgs)
        MoverFila(1)
    End Sub

    Private Sub MoverFila(delta As Integer)
        Dim dt = Tabla()
        If dt Is Nothing OrElse _dgv.CurrentRow Is Nothing Then
            Return
        End If
        ' The grid row index is also used as the DataTable row index, so any column sort is
        ' cleared first and the grid shows rows in table order.
        Dim fila As DataRow = CType(_dgv.CurrentRow.DataBoundItem, DataRowView).Row
        dt.DefaultView.Sort = String.Empty
        Dim iOrigen As Integer = dt.Rows.IndexOf(fila)
        ' For example, the row at index 2 with Subir swaps with index 1, while the first row with
        ' Subir or the last with Bajar returns without change.
        Dim iDestino As Integer = iOrigen + delta
        If iDestino < 0 OrElse iDestino >= dt.Rows.Count Then
            Return
        End If
        ' Whole value arrays are swapped, id included, so each section's data moves together with
        ' its id. Only orden is then rewritten by position.
        Dim itemsA As Object() = dt.Rows(iOrigen).ItemArray
        Dim itemsB As Object() = dt.Rows(iDestino).ItemArray
        dt.Rows(iOrigen).ItemArray = itemsB
        dt.Rows(iDestino).ItemArray = itemsA
        RenumerarOrdenes()
        ' Selection follows the moved row, so repeated clicks keep moving the same section.
        _dgv.ClearSelection()
        _dgv.Rows(iDestino).Selected = True
        _dgv.CurrentCell = _dgv.Rows(iDestino).Cells("cod_seccion")
        _modificado = True
    End Sub

    Private Sub RenumerarOrdenes()
        Dim dt = Tabla()
        If dt Is Nothing Then
            Return
        End If
        Dim orden As Integer = 1
        ' Assigns orden as the 1-based position in dt.Rows, which matches what the unsorted grid
        ' shows.
        For Each r As DataRow In dt.Rows
            r("orden") = orden
            orden += 1
        Next
    End Sub

    Private Sub OnGuardar(sender As Object, e As EventArgs)
        If _indice Is Nothing Then
            MsgBox("No hay plantilla que guardar.")
            Return
        End If
        ' Commits a cell still being edited so its value is in the DataTable before rows are read.
        _dgv.EndEdit()
        Dim dt = Tabla()
        If dt Is Nothing Then
            Return
        End If

        Dim f = New Funciones(_asunto.ToString(CultureInfo.InvariantCulture), _authId.ToString(CultureInfo.InvariantCulture), _idCliente.ToString(CultureInfo.InvariantCulture))
        Dim ordenes = New List(Of Integer)()
        Dim guardadas = New HashSet(Of Integer)()
        Try
            ' Renumbering before saving makes the Orden sent for each section match its position
            ' in the grid.
            RenumerarOrdenes()
            For Each r As DataRow In dt.Rows
                Dim s = FilaASeccion(r)
                ' Rows are saved in grid order, and each returned id is written back into the row.
                ' If a later row fails, the rows before it keep their new ids.
                Dim idNuevo As Integer = DocumentoDosierIndice.GuardarSeccion(f, _indice.Id, s, _authId)
                r("id_dosier_seccion") = idNuevo
                ordenes.Add(idNuevo)
                guardadas.Add(idNuevo)
            Next
            ' Eliminar en BD las secciones quitadas de la grilla.
            For Each s In _indice.Secciones
                ' Only ids from the loaded snapshot that no row returned are deleted. New rows
                ' never appear in the snapshot, and ids of 0 or less are skipped.
                If s.Id > 0 AndAlso Not guardadas.Contains(s.Id) Then
                    DocumentoDosierIndice.EliminarSeccion(f, s.Id, _authId)
                End If
            Next
            ' Deletions run before this call, so the id list holds only sections that still exist,
            ' in grid order.
            DocumentoDosierIndice.ReordenarSecciones(f, _indice.Id, ordenes)
            ' Reloading replaces _indice and the table with the stored state, so the next save
            ' compares against the new snapshot.
            Cargar()
            _modificado = False
            MsgBox("Plantilla guardada.")
        Catch ex As Exception
            ' On failure the grid keeps the user's rows and any ids already written back, and
            ' _indice still holds the old snapshot.
            MsgBox("No se pudo guardar: " & ex.Message)
        End Try
    End Sub

    Private Shared Function FilaASeccion(r As DataRow) As DocumentoDosierIndice.Seccion
        Dim idSec As Integer
        ' A failed parse leaves 0. DBNull becomes an empty string here, which also yields 0.
        Integer.TryParse(Convert.ToString(r("id_dosier_seccion"), CultureInfo.InvariantCulture), idSec)
        Dim orden As Integer
        Integer.TryParse(Convert.ToString(r("orden"), CultureInfo.InvariantCulture), orden)
        Dim idTipo As Integer
        Integer.TryParse(Convert.ToString(r("id_tipo_fichero"), CultureInfo.InvariantCulture), idTipo)
        Return New DocumentoDosierIndice.Seccion With {
            .Id = idSec,
            .Orden = orden,
            .Cod = Convert.ToString(r("cod_seccion"), CultureInfo.InvariantCulture).Trim(),
            .Titulo = Convert.ToString(r("titulo_indice"), CultureInfo.InvariantCulture).Trim(),
            .Origen = Convert.ToString(r("origen"), CultureInfo.InvariantCulture).Trim(),
            .CodFormato = Convert.ToString(r("cod_formato"), CultureInfo.InvariantCulture).Trim(),
            .CodGenerador = Convert.ToString(r("cod_generador"), CultureInfo.InvariantCulture).Trim(),
            .CodPlantilla = Convert.ToString(r("cod_plantilla"), CultureInfo.InvariantCulture).Trim(),
            .IdTipoFichero = If(idTipo > 0, idTipo, CType(Nothing, Integer?)),
            .Standalone = Convert.ToBoolean(r("standalone"), CultureInfo.InvariantCulture),
            .Obligatorio = Convert.ToBoolean(r("obligatorio"), CultureInfo.InvariantCulture)
        }
    End Function

    Private Sub OnCerrar(sender As Object, e As EventArgs)
        ' The prompt appears only when _modificado is set. Answering anything other than Yes keeps
        ' the dialog open.
        If _modificado AndAlso MsgBox("Hay cambios sin guardar. ¿Cerrar igualmente?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
            Return
        End If
        ' The result is OK whether or not anything was saved, so callers cannot tell from it
        ' whether the template changed.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
