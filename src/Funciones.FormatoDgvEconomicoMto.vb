' Formats DataGridViews once data binding finishes, through four handlers that each take the grid
' as the sender and work on it independently, with no shared state. Each handler first stripes the
' rows by index parity, then walks the columns and picks settings by HeaderText, such as fill
' weight, currency format, alignment, visibility, editability and, in the last one, display order.
' Column names that no Case lists keep the grid's own settings. Any exception stops the remaining
' formatting, and a message box shows the error number and description; rows and columns already
' changed keep their new settings.
Partial Public Class Funciones

    Public Sub Dgv_DataBindingComplete_resumenes_control_economico(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv_principal As New DataGridView
        ' The grid handled is the one passed in as sender, so the new grid created on the line
        ' above is discarded straight away.
        dgv_principal = sender
        ' The grid as a whole is left editable, but the column loop below makes every column
        ' read-only, so no cell can be edited in this view.
        dgv_principal.ReadOnly = False
        Try
            'filas estilo
            For Each row As DataGridViewRow In dgv_principal.Rows
                ' Takes the last digit of the row index, so the test is the same as checking for
                ' an even index, because a digit can never match the commas. For example, row 10
                ' ends in 0 and turns LightGray, while row 13 ends in 3 and turns WhiteSmoke.
                If "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each column As DataGridViewColumn In dgv_principal.Columns
                ' The index is found by looking up the same column object, so Columns(index) and
                ' column refer to the same column.
                Dim index As Integer = dgv_principal.Columns.IndexOf(column)
                dgv_principal.Columns(index).ReadOnly = True

                Select Case column.HeaderText
                    ' These money columns are formatted with "c2", which uses the current
                    ' culture's currency symbol and two decimals. The format only affects numeric
                    ' values; text values are shown as they are.
                    Case "importe contrato", "importe trabajos", "importe tnp", "importe tnp_firmado", "importe tnp_pte_firma", "contrato disponible", "total contrato", "importe tnp_pte_firma_inversion", "importe tnp_pte_firma_parada", "importe tnp_firmado_inversion", "importe tnp_firmado_parada", "importe trabajos_inversion", "importe trabajos_parada", "importe contrato_inversion", "importe contrato_parada"
                        column.FillWeight = 125
                        column.DefaultCellStyle.Format = "c2"
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case "descripcion"
                        ' In fill mode FillWeight is relative, so descripcion gets about 300/125 =
                        ' 2.4 times the width of each money column.
                        column.FillWeight = 300
                End Select
                ' The column is hidden but stays in the grid, so its id value can still be read
                ' from the row in code.
                If column.HeaderText.ToString = "id_asunto" Then column.Visible = False
            Next
        Catch ex As Exception
            ' Err.Number and Err.Description describe the exception caught here. Formatting
            ' already applied stays, and the rest is skipped.
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        End Try
    End Sub

    Public Sub Dgv_DataBindingComplete_preciario_formulario_tnp(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv_principal As New DataGridView
        dgv_principal = sender
        dgv_principal.ReadOnly = False
        Try
            'filas estilo
            For Each row As DataGridViewRow In dgv_principal.Rows
                If "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each column As DataGridViewColumn In dgv_principal.Columns
                Dim index As Integer = dgv_principal.Columns.IndexOf(column)
                dgv_principal.Columns(index).ReadOnly = True
                ' Every column first gets a neutral default of weight 100 and centred text. The
                ' Select Case below runs after these defaults, so its values win for the named
                ' columns.
                column.FillWeight = 100
                column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Select Case column.HeaderText
                    Case "precio_unitario", "importe"
                        column.DefaultCellStyle.Format = "c2"
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case "cantidad"
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case "descripcion"
                        ' With the other columns at 100, descripcion takes about eight times their
                        ' width and is left-aligned so long text reads from its start.
                        column.FillWeight = 800
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                End Select
                ' These three id and classification columns stay bound but are hidden from view.
                If column.HeaderText.ToString = "id_preciario" Or column.HeaderText.ToString = "id_linea" Or column.HeaderText.ToString = "clasificacion_linea" Then column.Visible = False
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the two handlers above, this one leaves ReadOnly alone on the grid and on its
    ''' columns, and it applies no currency format.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_trasmital_mto(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv_principal As New DataGridView
        dgv_principal = sender
        Try
            'filas estilo
            For Each row As DataGridViewRow In dgv_principal.Rows
                If "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each column As DataGridViewColumn In dgv_principal.Columns
                Dim index As Integer = dgv_principal.Columns.IndexOf(column)
                Select Case column.HeaderText
                    Case "nombre_file"
                        column.FillWeight = 450
                    Case "extension"
                        column.FillWeight = 75
                    Case "f_mail"
                        column.FillWeight = 125
                End Select
                ' The hash and upload id columns are hidden but still hold their values for code
                ' that reads the selected row.
                If column.HeaderText.ToString = "id_hash_file" Or column.HeaderText.ToString = "id_upload" Then column.Visible = False
            Next


        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        End Try
    End Sub

    Public Sub dgv_DataBindingComplete_trasmital_mto_gestion(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv_principal As New DataGridView
        dgv_principal = sender
        Try
            'filas estilo
            For Each row As DataGridViewRow In dgv_principal.Rows
                If "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            For Each column As DataGridViewColumn In dgv_principal.Columns
                Dim index As Integer = dgv_principal.Columns.IndexOf(column)
                ' Each named column gets a fixed DisplayIndex from 0 to 19, which sets the order
                ' in which the columns are shown, whatever their order in the data source.
                Select Case dgv_principal.Columns(index).HeaderText
                    Case "Destination"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 0
                    Case "Area"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 1
                    Case "id_referencia"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 2
                    Case "Line"
                        dgv_principal.Columns(index).FillWeight = 125
                        dgv_principal.Columns(index).DisplayIndex = 3
                        dgv_principal.Columns(index).DefaultCellStyle.BackColor = Color.PaleGreen
                    Case "Sheet"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 4
                    Case "iso_rev"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 5
                        dgv_principal.Columns(index).DefaultCellStyle.BackColor = Color.PaleTurquoise
                    Case "cod_isometrico"
                        dgv_principal.Columns(index).FillWeight = 250
                        dgv_principal.Columns(index).DisplayIndex = 6
                        dgv_principal.Columns(index).DefaultCellStyle.BackColor = Color.PaleGreen
                    Case "revision"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 7
                        dgv_principal.Columns(index).DefaultCellStyle.BackColor = Color.PaleTurquoise
                    Case "Comp_code"
                        dgv_principal.Columns(index).FillWeight = 125
                        dgv_principal.Columns(index).DisplayIndex = 8
                    Case "short_desc"
                        dgv_principal.Columns(index).FillWeight = 400
                        dgv_principal.Columns(index).DisplayIndex = 9
                    Case "qty"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 10
                    Case "comp_um"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 11
                    Case "OK"
                        dgv_principal.Columns(index).FillWeight = 75
                        ' OK is the only column this handler marks editable. The other columns
                        ' keep the read-only state the grid already gives them.
                        dgv_principal.Columns(index).DisplayIndex = 12
                        dgv_principal.Columns(index).DefaultCellStyle.BackColor = Color.AliceBlue
                        dgv_principal.Columns(index).ReadOnly = False
                    Case "id_isometrico"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 13
                        ' The id and audit columns from here to the end are placed last and then
                        ' hidden, so they stay available to code without being shown.
                        dgv_principal.Columns(index).Visible = False
                    Case "id_material"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 14
                        dgv_principal.Columns(index).Visible = False
                    Case "hash_iso_material"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 15
                        dgv_principal.Columns(index).Visible = False
                    Case "id_ult_rev"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 16
                        dgv_principal.Columns(index).Visible = False
                    Case "e_crear"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 17
                        dgv_principal.Columns(index).Visible = False
                    Case "f_crear"
                        dgv_principal.Columns(index).FillWeight = 75
                        dgv_principal.Columns(index).DisplayIndex = 18
                        dgv_principal.Columns(index).Visible = False
                    Case "id_mto_gestion"
                        dgv_principal.Columns(index).FillWeight = 75
                        ' A DisplayIndex must be below the column count, so these values need at
                        ' least 20 columns. With fewer, the assignment throws, the Catch reports
                        ' it, and the columns not yet reached stay unformatted.
                        dgv_principal.Columns(index).DisplayIndex = 19
                        dgv_principal.Columns(index).Visible = False
                End Select
            Next


        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        End Try
    End Sub

End Class
