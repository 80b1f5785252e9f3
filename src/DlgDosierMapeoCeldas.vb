''' <summary>
''' Mapeo editable de celdas de una plantilla XLSX.
''' </summary>
Public Class DlgDosierMapeoCeldas

    ''' <summary>
    ''' Context ids kept for the life of the dialog. Each backend call rebuilds a Funciones from
    ''' them as invariant-culture strings, and _authId is also passed to the upload, save and delete
    ''' calls.
    ''' </summary>
    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer
    ''' <summary>
    ''' Trimmed in the constructor, with Nothing becoming an empty string, so the title, the
    ''' messages and every CargarEnNivel lookup use the same code.
    ''' </summary>
    Private ReadOnly _codPlantilla As String
    ''' <summary>
    ''' Passed unchanged to CargarEnNivel on each load and after an upload.
    ''' </summary>
    Private ReadOnly _soloObra As Boolean

    ''' <summary>
    ''' Nothing when no template exists at the resolved level, and both Examinar and Guardar check
    ''' for this before doing anything. Its Celdas list is a snapshot from the last load, and
    ''' OnGuardar compares against it to find rows that were deleted in the grid.
    ''' </summary>
    Private _plantilla As DocumentoPlantillaXlsx
    ''' <summary>
    ''' Dirty flag set by grid edits, sheet-name edits, add, delete and move. Only a completed load
    ''' clears it, and OnCerrar reads it to ask before discarding changes.
    ''' </summary>
    Private _modificado As Boolean

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer,
                   codPlantilla As String, Optional soloObra As Boolean = False)
        MyBase.New()
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
        _codPlantilla = If(codPlantilla, "").Trim()
        _soloObra = soloObra
        ' Order matters: the controls must exist before Cargar writes to the label, the text boxes
        ' and the grid.
        InicializarUi()
        Cargar()
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Mapeo de celdas — " & _codPlantilla
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = True
        Me.Width = 920
        Me.Height = 580
        Me.Font = New Font("Segoe UI", 9.0F)

        ' Four rows: a 36 px header label, a 78 px metadata bar with two inner rows, the grid
        ' taking the remaining height, and a 40 px button strip.
        Dim main As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(8)}
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))

        _lbl = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        main.Controls.Add(_lbl, 0, 0)

        Dim metaBar As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 5, .RowCount = 2}
        metaBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F))
        metaBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30.0F))
        metaBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95.0F))
        metaBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
        metaBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100.0F))
        metaBar.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        metaBar.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))

        metaBar.Controls.Add(New Label() With {.Text = "Hoja PDF", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        _txtHojaPdf = New TextBox() With {.Dock = DockStyle.Fill}
        ' Any text change marks the dialog dirty, including the text Cargar sets itself. That is
        ' why Cargar clears _modificado as its last step.
        AddHandler _txtHojaPdf.TextChanged, AddressOf OnMetaCambiada
        metaBar.Controls.Add(_txtHojaPdf, 1, 0)

        metaBar.Controls.Add(New Label() With {.Text = "Fichero / upload", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        ' Read-only, so the path changes only through Examinar.... Its TextChanged refreshes the
        ' file-type hint.
        _txtRuta = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True}
        AddHandler _txtRuta.TextChanged, AddressOf OnRutaCambiada
        metaBar.Controls.Add(_txtRuta, 3, 0)

        Dim btnExaminar As Button = Boton("Examinar...", AddressOf OnExaminarPlantilla)
        btnExaminar.Dock = DockStyle.Fill
        btnExaminar.Margin = New Padding(4, 1, 0, 1)
        metaBar.Controls.Add(btnExaminar, 4, 0)

        _lblTipoFichero = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(90, 102, 118), .Text = "Suba Excel (.xlsx) o Word (.docx). El mapeo de celdas aplica a Excel."}
        ' The hint label spans all five columns of the bar's second row.
        metaBar.SetColumnSpan(_lblTipoFichero, 5)
        metaBar.Controls.Add(_lblTipoFichero, 0, 1)

        main.Controls.Add(metaBar, 0, 1)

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
        ' Any committed cell edit marks the dialog dirty.
        AddHandler _dgv.CellValueChanged, AddressOf OnCeldaCambiada
        main.Controls.Add(_dgv, 0, 2)

        Dim botones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 4, 0, 0)}
        botones.Controls.Add(Boton("Añadir", AddressOf OnAnadir))
        botones.Controls.Add(Boton("Eliminar", AddressOf OnEliminar))
        botones.Controls.Add(Boton("Subir", AddressOf OnSubir))
        botones.Controls.Add(Boton("Bajar", AddressOf OnBajar))
        botones.Controls.Add(Boton("Guardar", AddressOf OnGuardar))
        botones.Controls.Add(Boton("Cerrar", AddressOf OnCerrar))
        main.Controls.Add(botones, 0, 3)

        Me.Controls.Add(main)
    End Sub

    ''' <summary>
    ''' Builds an auto-sized button wired to the given click handler. The right margin of 8 spaces
    ''' the buttons apart in the flow panel.
    ''' </summary>
    Private Shared Function Boton(texto As String, handler As EventHandler) As Button
        Dim b As New Button() With {.Text = texto, .AutoSize = True, .Margin = New Padding(0, 0, 8, 0), .Height = 28, .FlatStyle = FlatStyle.System}
        AddHandler b.Click, handler
        Return b
    End Function

    ' ============================================================
    '  Carga
    ' ============================================================
    Private Sub Cargar()
        ' The ids are formatted with the invariant culture, so the strings passed on do not depend
        ' on the user's regional settings.
        Dim f = New Funciones(_asunto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                              _authId.ToString(System.Globalization.CultureInfo.InvariantCulture),
                              _idCliente.ToString(System.Globalization.CultureInfo.InvariantCulture))
        _plantilla = DocumentoPlantillaXlsx.CargarEnNivel(f, _codPlantilla, _asunto, _idCliente, _soloObra)
        ' With no template at this level the grid is left unbound. Tabla() then returns Nothing,
        ' so add, delete-renumber, move and save all stop early.
        If _plantilla Is Nothing Then
            _lbl.Text = "No hay plantilla '" & _codPlantilla & "' en este nivel."
            _dgv.DataSource = Nothing
            Return
        End If

        ' The available data codes only appear in the header as a reference for the cod_dato
        ' column. Nothing here checks grid values against them.
        Dim codDatosDisponibles As String() = DocumentoPlantillaXlsx.ListarCodigosDato(f)
        _lbl.Text = "Plantilla " & _plantilla.Cod & " · " & _plantilla.NivelTexto & " · id " & _plantilla.Id & "  |  cod_dato: " & String.Join(", ", codDatosDisponibles)
        ' Setting these texts raises TextChanged: the sheet box marks the dialog dirty and the
        ' path box refreshes the hint. The explicit ActualizarTipoFichero call still matters when
        ' the path text is unchanged or the sheet name changed after it.
        _txtHojaPdf.Text = _plantilla.HojaPdf
        _txtRuta.Text = TextoFicheroPlantilla(_plantilla)
        ActualizarTipoFichero()

        ' The grid edits this disconnected table, and nothing is written until OnGuardar. id_celda
        ' holds the stored id, or 0 for rows added in the grid.
        Dim dt As New DataTable()
        dt.Columns.Add("id_celda", GetType(Integer))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("hoja", GetType(String))
        dt.Columns.Add("celda", GetType(String))
        dt.Columns.Add("cod_dato", GetType(String))
        dt.Columns.Add("valor_fijo", GetType(String))
        For Each c In _plantilla.Celdas
            dt.Rows.Add(c.Id, c.Orden, c.Hoja, c.Ref, c.CodDato, c.ValorFijo)
        Next
        ' Binding generates one grid column per table column, which ConfigurarColumnas then hides
        ' or relabels.
        _dgv.DataSource = dt
        ConfigurarColumnas()
        _modificado = False
    End Sub

    Private Sub ConfigurarColumnas()
        ' The Contains checks let this run even if a column is absent.
        If _dgv.Columns.Count = 0 Then Return
        If _dgv.Columns.Contains("id_celda") Then _dgv.Columns("id_celda").Visible = False
        If _dgv.Columns.Contains("orden") Then
            _dgv.Columns("orden").HeaderText = "Nº"
            _dgv.Columns("orden").FillWeight = 35
            ' Read-only because Renumerar rewrites orden in steps of 10 after every delete, move
            ' and save.
            _dgv.Columns("orden").ReadOnly = True
        End If
        If _dgv.Columns.Contains("hoja") Then _dgv.Columns("hoja").HeaderText = "Hoja"
        If _dgv.Columns.Contains("celda") Then _dgv.Columns("celda").HeaderText = "Celda"
        If _dgv.Columns.Contains("cod_dato") Then _dgv.Columns("cod_dato").HeaderText = "cod_dato"
        If _dgv.Columns.Contains("valor_fijo") Then _dgv.Columns("valor_fijo").HeaderText = "valor_fijo (LITERAL)"
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid is unbound, which happens when no template is loaded.
    ''' </summary>
    Private Function Tabla() As DataTable
        Return TryCast(_dgv.DataSource, DataTable)
    End Function

    ''' <summary>
    ''' With upload id 7 and path "x.xlsx" this gives "upload #7 — x.xlsx". With id 7 and an empty
    ''' path it gives "upload #7". With no id, or an id of 0 or less, it gives just the trimmed
    ''' path, which may be empty.
    ''' </summary>
    Private Shared Function TextoFicheroPlantilla(p As DocumentoPlantillaXlsx) As String
        If p Is Nothing Then Return ""
        Dim rel = If(p.RutaRelativa, "").Trim()
        If p.IdUpload.HasValue AndAlso p.IdUpload.Value > 0 Then
            If rel = "" Then Return "upload #" & p.IdUpload.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Return "upload #" & p.IdUpload.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) & " — " & rel
        End If
        Return rel
    End Function

    Private Sub ActualizarTipoFichero()
        ' Returns early if the hint label has not been created yet.
        If _lblTipoFichero Is Nothing Then Return
        Dim rel As String = If(_plantilla Is Nothing, "", (If(_plantilla.RutaRelativa, "")).Trim())
        ' A positive upload id means the file lives in the uploads store. Otherwise only a
        ' relative path may exist.
        Dim enGestor = (_plantilla IsNot Nothing AndAlso _plantilla.IdUpload.HasValue AndAlso _plantilla.IdUpload.Value > 0)
        ' With neither an upload nor a path, only the upload instructions are shown.
        If Not enGestor AndAlso rel = "" Then
            _lblTipoFichero.Text = "Suba Excel (.xlsx/.xlsm) o Word (.docx/.doc) con Examinar... Se guarda en el gestor documental (uploads) y queda disponible en cualquier red."
            Return
        End If
        Dim etiquetaAlmacen = If(enGestor, "En gestor (uploads) — ", "Solo local/legado — ")
        ' The type is judged from the relative path. For Excel the hint names the PDF sheet, or
        ' "todas" when the sheet box is blank.
        If DocumentoPlantillaXlsx.EsPlantillaExcel(rel) Then
            _lblTipoFichero.Text = etiquetaAlmacen & "Excel: puede mapear celdas abajo y exportar hoja PDF (" & If(String.IsNullOrWhiteSpace(_txtHojaPdf.Text), "todas", _txtHojaPdf.Text.Trim()) & ")."
        ElseIf DocumentoPlantillaXlsx.EsPlantillaWord(rel) Then
            _lblTipoFichero.Text = etiquetaAlmacen & "Word vinculado como plantilla. El mapeo de celdas de esta pantalla aplica solo a Excel."
        Else
            ' Unknown type: the hint shows the path, or the upload text when the path is empty.
            _lblTipoFichero.Text = etiquetaAlmacen & If(rel <> "", rel, TextoFicheroPlantilla(_plantilla))
        End If
    End Sub

    Private Sub OnExaminarPlantilla(sender As Object, e As EventArgs)
        If _plantilla Is Nothing Then
            MsgBox("No hay plantilla cargada en este nivel. Cree primero el override/plantilla del codigo '" & _codPlantilla & "'.")
            Return
        End If
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar plantilla del documento (" & _codPlantilla & ")"
            dlg.Filter = "Plantillas Excel o Word|*.xlsx;*.xlsm;*.xls;*.docx;*.doc|Excel|*.xlsx;*.xlsm;*.xls|Word|*.docx;*.doc|Todos|*.*"
            dlg.FilterIndex = 1
            dlg.CheckFileExists = True
            dlg.Multiselect = False
            ' Cancelling leaves the template untouched.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim f = New Funciones(_asunto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                                      _authId.ToString(System.Globalization.CultureInfo.InvariantCulture),
                                      _idCliente.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ' The upload receives the template id, the chosen local file and the current PDF
                ' sheet text, and returns the new upload id.
                Dim idUpload = DocumentoPlantillaXlsx.SubirFicheroComoPlantillaUpload(f, _asunto, _authId, _idCliente,
                    _plantilla.Id, dlg.FileName, _codPlantilla, _txtHojaPdf.Text.Trim())
                ' Local values are set first, so the dialog reflects the upload even if the reload
                ' below returns Nothing. When the reload does return a template, its stored upload
                ' id and path replace them.
                _plantilla.IdUpload = idUpload
                _plantilla.RutaRelativa = IO.Path.GetFileName(dlg.FileName)

                Dim resolved = DocumentoPlantillaXlsx.CargarEnNivel(f, _codPlantilla, _asunto, _idCliente, _soloObra)
                If resolved IsNot Nothing Then
                    _plantilla.IdUpload = resolved.IdUpload
                    _plantilla.RutaRelativa = resolved.RutaRelativa
                End If
                _txtRuta.Text = TextoFicheroPlantilla(_plantilla)
                ActualizarTipoFichero()

                Dim msg = "Plantilla subida al gestor documental y vinculada a '" & _codPlantilla & "'." & Environment.NewLine &
                    "id_upload: " & idUpload.ToString(System.Globalization.CultureInfo.InvariantCulture) & Environment.NewLine & Environment.NewLine &
                    "Ya esta disponible para tecnicos en otras delegaciones/redes (mismo acceso SFTP que el resto de documentos)."
                ' Word files get an extra note, because the cell mapping in this grid only fills
                ' Excel.
                If DocumentoPlantillaXlsx.EsPlantillaWord(_plantilla.RutaRelativa) Then
                    msg &= Environment.NewLine & Environment.NewLine &
                        "Nota: el mapeo de celdas de esta pantalla rellena Excel. Word queda registrado como plantilla del documento."
                End If
                MsgBox(msg, MsgBoxStyle.Information)
            Catch ex As Exception
                ' An exception from the upload or the reload is shown as a message and the dialog
                ' stays open. Values already assigned to _plantilla before the failure are kept.
                MsgBox("No se pudo subir la plantilla al gestor: " & ex.Message)
            End Try
        End Using
    End Sub

    ' ============================================================
    '  Edición desconectada
    ' ============================================================
    Private Sub OnAnadir(sender As Object, e As EventArgs)
        ' Appends a default row with id 0, which OnGuardar saves as a new cell. Its orden is the
        ' highest parsable orden plus 10: rows at 10, 20 and 30 give 40.
        Dim dt = Tabla()
        If dt Is Nothing Then Return
        Dim maxOrden As Integer = 0
        For Each r As DataRow In dt.Rows
            Dim o As Integer
            ' Values that do not parse as integers are skipped when looking for the maximum.
            If Integer.TryParse(Convert.ToString(r("orden")), o) AndAlso o > maxOrden Then maxOrden = o
        Next
        dt.Rows.Add(0, maxOrden + 10, "Cover", "A1", "TP", "")
        _modificado = True
    End Sub

    Private Sub OnEliminar(sender As Object, e As EventArgs)
        If _dgv.CurrentRow Is Nothing Then Return
        ' The cell reference is read only for the confirmation text.
        Dim celda = Convert.ToString(_dgv.CurrentRow.Cells("celda").Value)
        If MsgBox("¿Eliminar el mapeo de " & celda & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
        ' Removing a bound row removes its DataRow from the table. Its stored id is then absent
        ' from the ids OnGuardar collects, so the save deletes it.
        _dgv.Rows.Remove(_dgv.CurrentRow)
        ' Closes the gap left in orden, so 10, 20, 30 with the middle row removed becomes 10, 20.
        Renumerar()
        _modificado = True
    End Sub

    Private Sub OnSubir(sender As Object, e As EventArgs)
        Mover(-1)
    End Sub

    Private Sub OnBajar(sender As Object, e As EventArgs)
        Mover(1)
    End Sub

    ''' <summary>
    ''' Swaps the current row with the one above (delta -1) or below (+1) by exchanging whole
    ''' ItemArrays, id_celda included, so each stored id travels with its mapping. A move past
    ''' either end does nothing.
    ''' </summary>
    Private Sub Mover(delta As Integer)
        Dim dt = Tabla()
        If dt Is Nothing OrElse _dgv.CurrentRow Is Nothing Then Return
        ' Any header sort is cleared so the grid shows rows in table order again, and the table
        ' index is taken from the bound row itself.
        Dim filaActual As DataRow = CType(_dgv.CurrentRow.DataBoundItem, DataRowView).Row
        dt.DefaultView.Sort = ""
        Dim idx = dt.Rows.IndexOf(filaActual)
        Dim nuevo = idx + delta
        If nuevo < 0 OrElse nuevo >= dt.Rows.Count Then Return
        Dim actual = dt.Rows(idx).ItemArray
        Dim otro = dt.Rows(nuevo).ItemArray
        dt.Rows(idx).ItemArray = otro
        dt.Rows(nuevo).ItemArray = actual
        ' The orden values moved with the swapped items, so they are rewritten in table order.
        ' Swapping the rows at 10 and 20 leaves 20, 10, which becomes 10, 20 again.
        Renumerar()
        _dgv.ClearSelection()
        ' With the sort cleared, the grid row index matches the table index, so the moved row
        ' stays selected and current.
        _dgv.Rows(nuevo).Selected = True
        _dgv.CurrentCell = _dgv.Rows(nuevo).Cells("celda")
        _modificado = True
    End Sub

    ''' <summary>
    ''' Rewrites orden as 10, 20, 30 and so on, following the table's row order. That is the order
    ''' OnGuardar saves and sends to ReordenarCeldas.
    ''' </summary>
    Private Sub Renumerar()
        Dim dt = Tabla()
        If dt Is Nothing Then Return
        Dim o As Integer = 10
        For Each r As DataRow In dt.Rows
            r("orden") = o
            o += 10
        Next
    End Sub

    ' ============================================================
    '  Guardar
    ' ============================================================
    Private Sub OnGuardar(sender As Object, e As EventArgs)
        If _plantilla Is Nothing Then
            MsgBox("No hay plantilla que guardar.")
            Return
        End If
        ' Commits a cell still being edited, so its value is in the DataTable before the rows are
        ' read.
        _dgv.EndEdit()
        Dim dt = Tabla()
        If dt Is Nothing Then Return

        Dim f = New Funciones(_asunto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                              _authId.ToString(System.Globalization.CultureInfo.InvariantCulture),
                              _idCliente.ToString(System.Globalization.CultureInfo.InvariantCulture))

        ' ordenIds keeps the saved ids in row order for the final reorder. idsMantenidos is the
        ' set used to detect deleted cells.
        Dim ordenIds As New List(Of Integer)
        Dim idsMantenidos As New HashSet(Of Integer)
        Try
            ' Metadata is saved first: the trimmed PDF sheet name, the trimmed relative path and
            ' the upload id.
            DocumentoPlantillaXlsx.ActualizarMeta(f, _plantilla.Id, _txtHojaPdf.Text.Trim(), (If(_plantilla.RutaRelativa, "")).Trim(), _plantilla.IdUpload)

            Renumerar()
            For Each r As DataRow In dt.Rows
                Dim cel As DocumentoPlantillaXlsx.Celda = FilaACelda(r)
                ' New rows go out with id 0. The returned id is written back into the row and
                ' collected, so the deletion check and the reorder below see the stored ids.
                Dim nuevoId = DocumentoPlantillaXlsx.GuardarCelda(f, _plantilla.Id, cel, _authId)
                r("id_celda") = nuevoId
                ordenIds.Add(nuevoId)
                idsMantenidos.Add(nuevoId)
            Next
            ' Las celdas eliminadas en la rejilla.
            For Each c In _plantilla.Celdas
                ' Only ids greater than 0 from the snapshot taken at the last load are candidates;
                ' grid-only rows never had a stored id.
                If c.Id > 0 AndAlso Not idsMantenidos.Contains(c.Id) Then
                    DocumentoPlantillaXlsx.EliminarCelda(f, c.Id, _authId)
                End If
            Next
            ' Sends the final order as the list of ids in grid row order.
            DocumentoPlantillaXlsx.ReordenarCeldas(f, _plantilla.Id, ordenIds)

            ' Reloading replaces both the grid and the snapshot, so the next save compares against
            ' what was just written. If an exception occurs, steps already completed are not
            ' undone in this method and no reload happens.
            Cargar()
            _modificado = False
            MsgBox("Mapeo guardado.")
        Catch ex As Exception
            MsgBox("No se pudo guardar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unparsable id or orden values become 0. An empty cell converts to an empty string. Text
    ''' fields are trimmed and the cell reference is upper-cased, so " b12 " is saved as "B12".
    ''' </summary>
    Private Shared Function FilaACelda(r As DataRow) As DocumentoPlantillaXlsx.Celda
        Dim id As Integer = 0
        Dim orden As Integer = 0
        Integer.TryParse(Convert.ToString(r("id_celda"), System.Globalization.CultureInfo.InvariantCulture), id)
        Integer.TryParse(Convert.ToString(r("orden"), System.Globalization.CultureInfo.InvariantCulture), orden)
        Return New DocumentoPlantillaXlsx.Celda() With {
            .Id = id,
            .Orden = orden,
            .Hoja = Convert.ToString(r("hoja"), System.Globalization.CultureInfo.InvariantCulture).Trim(),
            .Ref = Convert.ToString(r("celda"), System.Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant(),
            .CodDato = Convert.ToString(r("cod_dato"), System.Globalization.CultureInfo.InvariantCulture).Trim(),
            .ValorFijo = Convert.ToString(r("valor_fijo"), System.Globalization.CultureInfo.InvariantCulture).Trim()
        }
    End Function

    ''' <summary>
    ''' Closes with DialogResult.OK whether or not anything was saved. With unsaved changes, the
    ''' user must confirm first.
    ''' </summary>
    Private Sub OnCerrar(sender As Object, e As EventArgs)
        If _modificado AndAlso MsgBox("Hay cambios sin guardar. ¿Cerrar igualmente?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
            Return
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only the sheet box uses this handler, because the path box is read-only.
    ''' </summary>
    Private Sub OnMetaCambiada(sender As Object, e As EventArgs)
        _modificado = True
    End Sub

    ''' <summary>
    ''' Keeps the hint in step with the shown file after a load or an upload.
    ''' </summary>
    Private Sub OnRutaCambiada(sender As Object, e As EventArgs)
        ActualizarTipoFichero()
    End Sub

    ''' <summary>
    ''' Raised for committed cell value changes in the grid.
    ''' </summary>
    Private Sub OnCeldaCambiada(sender As Object, e As DataGridViewCellEventArgs)
        _modificado = True
    End Sub

End Class
