' Shows a modal grid for editing the manual alphanumeric item code of each test linked to one
' remittance, and saves the edits to the database. Mostrar checks its inputs and loads rows
' through SqlListadoCodItemRemesa into a DataTable that the grid edits in place. On Guardar it
' passes that same table to GuardarCodItems, which validates every row before writing any of them.
' TextoCodItem turns a cell into the trimmed string used by both validation and saving. The
' function returns True only after a successful save closes the dialog with OK.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public NotInheritable Class EndRemesaCodItemDialogo
    ''' <summary>
    ''' Longest trimmed item GuardarCodItems accepts; a longer one stops the whole save.
    ''' </summary>
    Private Const LongitudMaxCodItem As Integer = 32

    ''' <summary>
    ''' Only shared members are exposed, so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Edición del ITEM alfanumérico (cod_item). La etiqueta numérica automática (etiqueta) no se toca.
    ''' </summary>
    Public Shared Function Mostrar(owner As Form, funciones As Funciones, idRemesa As Integer, codRemesa As String) As Boolean
        ' The title is built first so every message box carries it, including the early
        ' rejections. For example, codRemesa " R-12 " gives "ITEM alfanumérico · remesa R-12".
        Dim tituloBase = "ITEM alfanumérico · remesa"
        If Not String.IsNullOrWhiteSpace(codRemesa) Then
            tituloBase &= " " & codRemesa.Trim()
        End If

        ' A missing Funciones or an id of zero or less ends here, before any query runs.
        If funciones Is Nothing OrElse idRemesa <= 0 Then
            MessageBox.Show(owner, "Seleccione una remesa válida.", tituloBase, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Dim dt As DataTable
        Try
            ' A query failure is shown to the user and returns False instead of propagating.
            dt = funciones.Consulta_datatable(SqlListadoCodItemRemesa(idRemesa))
        Catch ex As Exception
            MessageBox.Show(owner, "Error al cargar ensayos de la remesa (¿falta la columna cod_item en BD?): " & ex.Message, tituloBase, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show(owner, "La remesa no tiene ensayos vinculados.", tituloBase, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Using frm As New Form()
            frm.Text = tituloBase
            frm.StartPosition = FormStartPosition.CenterParent
            frm.Size = New Size(820, 520)
            frm.MinimizeBox = False
            frm.MaximizeBox = True
            frm.ShowInTaskbar = False

            Dim grid As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
                .SelectionMode = DataGridViewSelectionMode.CellSelect,
                .MultiSelect = False,
                .DataSource = dt
            }
            ' Giving the grid its own BindingContext makes it create its columns from dt now,
            ' before it sits on a form, so the loop below can find them.
            grid.BindingContext = New BindingContext()

            ' Column names are the query aliases, lower-cased. Every column except cod_item is
            ' read-only. id_end_requerido is hidden but stays in dt, because GuardarCodItems uses
            ' it in the WHERE clause.
            For Each col As DataGridViewColumn In grid.Columns
                Dim n = col.Name.ToLowerInvariant()
                col.ReadOnly = (n <> "cod_item")
                Select Case n
                    Case "cod_item"
                        col.HeaderText = "ITEM (manual)"
                        col.Width = 130
                    Case "item_num"
                        col.HeaderText = "etiqueta nº"
                    Case "id_end_requerido"
                        col.Visible = False
                    Case "union_cod"
                        col.HeaderText = "unión"
                    Case "end_cod"
                        col.HeaderText = "END"
                End Select
            Next

            Dim lbl As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 38,
                .Padding = New Padding(8, 6, 8, 0),
                .Text =
                    "Edite el ITEM alfanumérico (única columna editable). La etiqueta numérica automática no se modifica." &
                    vbCrLf &
                    "Vacío = en Excel de remesa y Alcance se usa la etiqueta numérica."
            }

            Dim flow As New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 44,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8, 8, 8, 6)
            }

            ' Cancel closes the form through its DialogResult without saving.
            Dim btnCancel As New Button() With {.Text = "Cancelar", .AutoSize = True, .DialogResult = DialogResult.Cancel}

            ' Guardar has no DialogResult, so a failed validation keeps the form open; OK is set
            ' by hand only when the save succeeds.
            Dim btnOk As New Button() With {.Text = "Guardar", .AutoSize = True}
            AddHandler btnOk.Click,
                Sub()
                    ' Commits a cell that is still being edited into dt, so the last typed value
                    ' is included.
                    grid.EndEdit()
                    Dim err = GuardarCodItems(funciones, dt)
                    If err Is Nothing Then
                        frm.DialogResult = DialogResult.OK
                        frm.Close()
                    Else
                        MessageBox.Show(frm, err, tituloBase, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End Sub

            ' Copies the numeric label into each empty or blank cod_item; rows whose item_num is
            ' NULL stay empty. Only dt changes, so nothing is stored until Guardar.
            Dim btnFill As New Button() With {.Text = "Rellenar vacíos ← nº", .AutoSize = True}
            AddHandler btnFill.Click,
                Sub()
                    grid.EndEdit()
                    For Each row As DataRow In dt.Rows
                        If String.IsNullOrWhiteSpace(Convert.ToString(row("cod_item"), CultureInfo.InvariantCulture)) AndAlso
                           Not IsDBNull(row("item_num")) Then
                            row("cod_item") = Convert.ToString(row("item_num"), CultureInfo.InvariantCulture)
                        End If
                    Next
                End Sub

            ' With RightToLeft flow, Cancelar appears rightmost, then Guardar, then the fill
            ' button.
            flow.Controls.Add(btnCancel)
            flow.Controls.Add(btnOk)
            flow.Controls.Add(btnFill)

            ' Docked controls added later are laid out first, so the label and the button bar take
            ' their edges and the grid fills what remains.
            frm.Controls.Add(grid)
            frm.Controls.Add(flow)
            frm.Controls.Add(lbl)

            frm.AcceptButton = btnOk
            frm.CancelButton = btnCancel

            ' Only OK counts as saved; Cancelar, Escape or closing the window returns False.
            If frm.ShowDialog(owner) = DialogResult.OK Then
                MessageBox.Show(owner, "ITEM guardados.", tituloBase, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' DISTINCT keeps one row per requirement even when it is linked to this remittance more than
    ''' once. IFNULL turns missing codes into empty strings, so the grid shows blanks instead of
    ''' DBNull.
    ''' </summary>
    Private Shared Function SqlListadoCodItemRemesa(idRemesa As Integer) As String
        Return "
SELECT DISTINCT
  rq.id_end_requerido,
  CONVERT(IFNULL(i.cod_isometrico, '') USING latin1) AS isometrico,
  CONVERT(IFNULL(u.cod_union, '') USING latin1) AS union_cod,
  CONVERT(IFNULL(e.cod_end, '') USING latin1) AS end_cod,
  rq.etiqueta AS item_num,
  CONVERT(IFNULL(rq.cod_item, '') USING latin1) AS cod_item
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end_requeridos_r_i ri
  ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
INNER JOIN gstpr_wm_end e ON e.id_end = rq.id_end
WHERE rq.f_eliminar IS NULL
  AND ri.id_end_remesa = " & idRemesa.ToString(CultureInfo.InvariantCulture) & "
ORDER BY i.cod_isometrico, u.cod_union, e.cod_end"
    End Function

    ''' <summary>
    ''' Returns Nothing on success, otherwise a message for the user. Empty items skip every check
    ''' and are later stored as NULL.
    ''' </summary>
    Private Shared Function GuardarCodItems(funciones As Funciones, dt As DataTable) As String
        If dt Is Nothing Then Return "Sin datos."

        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            Dim item = TextoCodItem(row)
            If item.Length = 0 Then Continue For

            If item.Length > LongitudMaxCodItem Then
                Return "ITEM «" & item & "» supera " & LongitudMaxCodItem.ToString(CultureInfo.InvariantCulture) & " caracteres."
            End If

            ' The first character must be a letter or digit; after it, letters, digits, - _ / .
            ' and whitespace are allowed. For example, "A-01/2" passes and "-A1" fails.
            If Not Regex.IsMatch(item, "^[0-9A-Za-z][0-9A-Za-z\-_/.\s]*$") Then
                Return "ITEM «" & item & "» no válido. Use letras y números y los signos - _ / ."
            End If

            ' Duplicates ignore case, so "a1" and "A1" collide.
            If Not vistos.Add(item) Then
                Return "ITEM duplicado en la remesa: «" & item & "»."
            End If
        Next

        ' Every row is written, changed or not, with one UPDATE each. The loop stops at the first
        ' failing UPDATE and returns its message.
        Try
            For Each row As DataRow In dt.Rows
                Dim idRq = Convert.ToInt32(row("id_end_requerido"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                Dim item = TextoCodItem(row)
                ' An empty item writes NULL, which clears the column; the dialog's label says the
                ' numeric label is then used instead.
                Dim valSql = If(item.Length = 0,
                                "NULL",
                                "CONVERT('" & item.Replace("'", "''") & "' USING latin1)")
                funciones.ejecutar_update(
                    "UPDATE gstpr_wm_end_requeridos SET cod_item = " & valSql &
                    " WHERE id_end_requerido = " & idRq & " AND f_eliminar IS NULL")
            Next
        Catch ex As Exception
            Return "Error al guardar: " & ex.Message
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A DBNull cell or a missing row gives "". Otherwise the value is trimmed, so "  A1 " is
    ''' checked and stored as "A1".
    ''' </summary>
    Private Shared Function TextoCodItem(row As DataRow) As String
        If row Is Nothing OrElse IsDBNull(row("cod_item")) Then Return ""
        Return Convert.ToString(row("cod_item"), CultureInfo.InvariantCulture).Trim()
    End Function
End Class
