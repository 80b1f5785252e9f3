' Formats DataGridView grids once data binding is complete, with one routine per grid. Each
' routine takes the grid passed as sender and stripes its rows by the parity of the row index. It
' then walks the columns and sets alignment, relative fill widths, read-only state and visibility,
' mostly by exact header text. Two routines also colour cells from their values: cells that are
' not "OK", or every cell of a row whose Estado is "anulado". The routines share no state, and in
' each one any exception is shown in a message box and ends the rest of that routine's formatting.
Partial Public Class Funciones

    ''' <summary>
    ''' Styles the incomplete-joints grid. It stripes the rows, centres and locks every column,
    ''' hides the two id columns and sets widths by header. Then it tints every cell from the fifth
    ''' column onward whose text is not "OK". The e argument is not read.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_uniones_incompletas(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True

        Try

            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                ' Parity comes from the last character of the index text, which is always a digit,
                ' so the commas in the list never match. For example, index 12 ends in "2" and is
                ' shaded dark gray, while index 13 ends in "3" and gets WhiteSmoke, so bands
                ' alternate starting with row 0 shaded.
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.DarkGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)
                dgv.Columns(index_col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' Each column is locked individually as well as the grid as a whole, so cells stay
                ' uneditable even if the grid-level flag is later cleared.
                dgv.Columns(index_col).ReadOnly = True
                'formato específico de la hoja

                Select Case dgv.Columns(index_col).HeaderText
                    ' Headers are matched exactly and case-sensitively, so any header not listed,
                    ' including a renamed one, falls through to Case Else with weight 75.
                    Case Is = "id_union"
                        dgv.Columns(index_col).Visible = False
                    Case Is = "id_isometrico"
                        dgv.Columns(index_col).Visible = False
                    Case Is = "cod_unidad"
                        ' FillWeight is a relative share used when columns are sized in Fill mode:
                        ' a 200 column gets twice the width of a 100 column and 8/3 the width of a
                        ' 75 one.
                        dgv.Columns(index_col).FillWeight = 200
                    Case Is = "cod_isometrico"
                        dgv.Columns(index_col).FillWeight = 200
                    Case Is = "cod_union"
                        dgv.Columns(index_col).FillWeight = 100
                    Case Else
                        dgv.Columns(index_col).FillWeight = 75
                End Select

            Next

            'Recorremos las columnsas de los extras OK
            For Each columna As DataGridViewColumn In dgv.Columns

                'Buscamos la columnas que son de las pruebas
                If columna.Index() > 3 Then

                    ' Only columns at index 4 or higher are checked, so the first four columns by
                    ' position are never tinted; this depends on column order, not on header text.
                    For Each row As DataGridViewRow In dgv.Rows

                        'Obtenemos cada celda
                        Dim celda As DataGridViewCell = row.Cells(columna.Index)
                        ' A Nothing value throws here and ends the whole routine in the Catch. A
                        ' DBNull value becomes an empty string, which is not "OK", so the cell is
                        ' tinted.
                        Dim valor As String = celda.Value.ToString

                        'Evaluamos su valor para comprobar si es OK o Fecha
                        If valor <> "OK" Then
                            ' The cell's own Style takes precedence over the row's striped
                            ' DefaultCellStyle, so the tint shows even though striping ran first.
                            celda.Style.BackColor = Color.PaleVioletRed
                        End If

                    Next
                End If

            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            ' Err.Number and Err.Description reflect the caught exception. Formatting applied
            ' before the failure stays, the rest is skipped, and the error is not rethrown to the
            ' caller.
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Stripes the isometrics grid in light gray, centres every column and hides id_isometrico.
    ''' Columns are not locked one by one here; only the grid-level ReadOnly is set.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_datos_isometricos_en_gestion_isometricos(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True


        Try
            For Each row As DataGridViewRow In dgv.Rows

                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If

            Next

            For Each columna As DataGridViewColumn In dgv.Columns
                ' The row styles only set BackColor, so this column alignment is still inherited
                ' by every cell.
                columna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                If columna.HeaderText.ToString = "id_isometrico" Then
                    columna.Visible = False
                End If

            Next
        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try


    End Sub


    ''' <summary>
    ''' Stripes the joints grid, centres every column and hides id_union. It also paints red every
    ''' cell of each row whose Estado cell reads exactly "anulado".
    ''' </summary>
    Public Sub dgv_DataBindingComplete_datos_uniones_en_gestion_uniones(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True

        Try


            'Estilo del datagridview
            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            'Formato específico de la hoja
            For Each columna As DataGridViewColumn In dgv.Columns
                columna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                If columna.HeaderText.ToString = "id_union" Then
                    columna.Visible = False
                End If


                'sombreamos las uniones anuladas en rojo
                For Each row As DataGridViewRow In dgv.Rows
                    ' This requires a column named Estado. If that column is missing, or its value
                    ' is Nothing, the lookup throws and the Catch stops formatting, possibly after
                    ' some columns were already painted.
                    Dim estado As String = row.Cells("Estado").Value.ToString()

                    'Sombreamos en rojo la unión anulada
                    If estado = "anulado" Then
                        row.Cells(columna.Index).Style.BackColor = Color.Red
                    End If


                Next

            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Formats a totals summary: light blue stripes, no row headers, a 25-pixel header row, and
    ''' currency format on the second column.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_resumen_asunto_contrato_totalizado(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender
        ' The grid-level flag is left False, but the loop below sets every column ReadOnly, so no
        ' cell can be edited through the grid.
        dgv.ReadOnly = False
        dgv.RowHeadersVisible = False
        dgv.ColumnHeadersHeight = 25

        Try

            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightBlue
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)

                dgv.Columns(index_col).ReadOnly = True


                ' Cases are chosen by position, not by header: only the column at index 1 gets
                ' "c2". That format shows numeric values as currency of the current culture with
                ' two decimals, so 1234.5 appears with ".50"-style decimals and the culture's
                ' symbol; text values are shown unchanged.
                Select Case columna.Index
                    Case Is = 1
                        columna.DefaultCellStyle.Format = "c2"
                        ' Right alignment keeps the currency amounts lined up on their decimal
                        ' places down the column.
                        columna.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End Select
            Next


        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try


    End Sub

    ''' <summary>
    ''' Stripes the revision-history grid, locks every column, widens descripcion and observaciones
    ''' to weight 300, and hides id_revision.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_historico_revisiones_isometricos(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True

        'Estilo, formato del datagridview
        Try
            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)

                dgv.Columns(index_col).ReadOnly = True

                Select Case columna.HeaderText
                    ' Against the default FillWeight of 100, weight 300 gives these columns three
                    ' times the share of an unweighted column in Fill mode.
                    Case Is = "descripcion", "observaciones"
                        columna.FillWeight = 300
                End Select

                If columna.HeaderText.ToString = "id_revision" Then
                    columna.Visible = False
                End If

            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Stripes the transmittal grid and sets widths and visibility by header. It never touches
    ''' ReadOnly at grid or column level, so editability stays as it already is.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_trasmital_isometricos(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender

        'Estilo, formato del datagridview
        Try

            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next


            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)

                ' Headers not listed in any case keep their current FillWeight.
                Select Case columna.HeaderText

                    Case Is = "nombre_file"
                        columna.FillWeight = 300

                    Case Is = "cod_isometrico"
                        columna.FillWeight = 250

                    Case Is = "hoja", "revision", "ultima_revision", "extension"
                        columna.FillWeight = 75

                    Case Is = "new_isometrico", "new_revision"
                        columna.FillWeight = 125

                End Select


                ' These four columns are hidden but remain in the grid, so their values can still
                ' be read from code through the row cells.
                If columna.HeaderText.ToString = "id_hash_file" Or
                        columna.HeaderText.ToString = "id_isometrico" Or
                        columna.HeaderText.ToString = "id_revision" Or
                        columna.HeaderText.ToString = "id_upload" Then

                    columna.Visible = False
                End If


            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try


    End Sub

    ''' <summary>
    ''' Applies the transmittal rules to this grid: the same striping, the same fill weights by
    ''' header and the same four hidden id columns. ReadOnly is not changed.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_desglose_mto(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender

        'Estilo, formato del datagridview
        Try

            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next


            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)

                Select Case columna.HeaderText

                    Case Is = "nombre_file"
                        columna.FillWeight = 300

                    Case Is = "cod_isometrico"
                        columna.FillWeight = 250

                    Case Is = "hoja", "revision", "ultima_revision", "extension"
                        columna.FillWeight = 75

                    Case Is = "new_isometrico", "new_revision"
                        columna.FillWeight = 125

                End Select


                If columna.HeaderText.ToString = "id_hash_file" Or
                        columna.HeaderText.ToString = "id_isometrico" Or
                        columna.HeaderText.ToString = "id_revision" Or
                        columna.HeaderText.ToString = "id_upload" Then

                    columna.Visible = False
                End If


            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Repeats the same formatting for the lmat breakdown grid. Any change to these header rules
    ''' must be made in all three routines to keep the grids consistent.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_desglose_lmat(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)

        Dim dgv As New DataGridView
        dgv = sender

        'Estilo, formato del datagridview
        Try

            For Each row As DataGridViewRow In dgv.Rows
                Dim lista_grupo As String = "0,2,4,6,8"
                If lista_grupo.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) = True Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next


            For Each columna As DataGridViewColumn In dgv.Columns
                Dim index_col As Integer = dgv.Columns.IndexOf(columna)

                Select Case columna.HeaderText

                    Case Is = "nombre_file"
                        columna.FillWeight = 300

                    Case Is = "cod_isometrico"
                        columna.FillWeight = 250

                    Case Is = "hoja", "revision", "ultima_revision", "extension"
                        columna.FillWeight = 75

                    Case Is = "new_isometrico", "new_revision"
                        columna.FillWeight = 125

                End Select


                If columna.HeaderText.ToString = "id_hash_file" Or
                        columna.HeaderText.ToString = "id_isometrico" Or
                        columna.HeaderText.ToString = "id_revision" Or
                        columna.HeaderText.ToString = "id_upload" Then

                    columna.Visible = False
                End If


            Next

        Catch ex As Exception

            Dim excepcion As Exception = ex
            MsgBox("Error numero: " & Err.Number & ", " & Err.Description)

        End Try


    End Sub

End Class
