' Fills, clears and checks the manual progress columns of the certification grid, shows the
' totals, and lets rows expand into detail rows. The manual routines and calculo_totales act on
' the first DataGridView found inside gb_datos; each call builds its own Funciones from
' id_asunto_, _auth_id and id_cliente_. The clear and fill routines write UD_Manual or Porc_Manual
' per row, then pass each changed cell's row and column to formulacion_manual_certificacion.
' calculo_totales writes seven amounts to text boxes and flags UD_c cells. The grid handlers turn
' '.' into ',' while typing and let an Expand column insert or remove rows tagged TipoFila "child"
' beneath a parent row.
Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

#Region "AVANCE MANUAL"

    Private Sub bt_limpiar_avance_Click(sender As Object, e As EventArgs) Handles bt_limpiar_avance.Click
        MsgBox(limpiar_avance())
    End Sub

    ''' <summary>
    ''' Clears UD_Manual on every data row and restores the alternating stripe, with even indexes
    ''' LightGray and odd ones WhiteSmoke. It then recomputes both manual columns of the row.
    ''' Returns "Proceso cancelado" when the grid has no UD_Manual column.
    ''' </summary>
    Public Function limpiar_avance() As String
        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim result = "Valores restaurados"

        ' Starts as an empty grid, so when gb_datos holds no DataGridView the column check below
        ' fails and the routine cancels instead of hitting Nothing.
        Dim dt_ As DataGridView = New DataGridView
        For Each ctrl As DataGridView In objetos_.ObtenerControles(Of DataGridView)(gb_datos)
            dt_ = ctrl
            Exit For
        Next
        If dt_.Columns.Contains("UD_Manual") = False Then
            result = "Proceso cancelado"
            Return result
        End If
        For Each row As DataGridViewRow In dt_.Rows

            ' The uncommitted new row at the bottom of the grid is left untouched.
            If row.IsNewRow = False Then
                row.Cells("UD_Manual").Value = DBNull.Value
                If row.Index Mod 2 = 0 Then
                    row.Cells("UD_Manual").Style.BackColor = Color.LightGray
                Else
                    row.Cells("UD_Manual").Style.BackColor = Color.WhiteSmoke
                End If
                ' Both UD_Manual and Porc_Manual are passed, so formulacion_manual_certificacion
                ' runs once for each of the row's two manual columns.
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("UD_Manual").Index)
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("Porc_Manual").Index)
            End If
        Next
        Return result
    End Function

    Private Sub bt_limpiar_porc_Click(sender As Object, e As EventArgs) Handles bt_limpiar_porc.Click
        MsgBox(limpiar_porc())
    End Sub

    ''' <summary>
    ''' Works like limpiar_avance but only on Porc_Manual, and only that column is passed on for
    ''' recalculation.
    ''' </summary>
    Public Function limpiar_porc() As String
        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim result = "Valores restaurados"
        Dim dt_ As New DataGridView
        For Each ctrl As DataGridView In objetos_.ObtenerControles(Of DataGridView)(gb_datos)
            dt_ = ctrl
            Exit For
        Next
        If dt_.Columns.Contains("Porc_Manual") = False Then
            result = "Proceso cancelado"
            Return result
        End If
        For Each row As DataGridViewRow In dt_.Rows
            If row.IsNewRow = False Then
                row.Cells("Porc_Manual").Value = DBNull.Value
                If row.Index Mod 2 = 0 Then
                    row.Cells("Porc_Manual").Style.BackColor = Color.LightGray
                Else
                    row.Cells("Porc_Manual").Style.BackColor = Color.WhiteSmoke
                End If
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("Porc_Manual").Index)
            End If
        Next
        RemoveHandler objetos_.TotalesActualizados, AddressOf calculo_totales
        Return result
    End Function

    Private Sub bt_avance_ud_manaual_Click(sender As Object, e As EventArgs) Handles bt_anadir_avance.Click
        MsgBox(avance_ud_manual())
    End Sub

    ''' <summary>
    ''' Fills UD_Manual with UD scaled by the percentage in nud_avance. Rows whose UD is DBNull are
    ''' skipped and keep their current UD_Manual.
    ''' </summary>
    Public Function avance_ud_manual() As String
        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim result = "Valores actualizados"
        Dim dt_ As New DataGridView
        For Each ctrl As DataGridView In objetos_.ObtenerControles(Of DataGridView)(gb_datos)
            dt_ = ctrl
            Exit For
        Next
        ' nud_avance is read as a percent, so 25 becomes 0.25.
        Dim nud As Decimal = nud_avance.Value / 100
        If dt_.Columns.Contains("UD_Manual") = False Then
            result = "Proceso cancelado"
            Return result
        End If
        For Each row As DataGridViewRow In dt_.Rows
            If IsDBNull(row.Cells("UD").Value) = False Then
                ' Example: with 25 and a UD of 13, a "Pulgadas" row gets Math.Round(3.25, 0) = 3,
                ' because Math.Round with no mode rounds half to even. Any other unit keeps 3.25.
                If row.Cells("unidad_medida").Value = "Pulgadas" Then
                    row.Cells("UD_Manual").Value = Math.Round(row.Cells("UD").Value * nud, 0)
                Else
                    row.Cells("UD_Manual").Value = row.Cells("UD").Value * nud
                End If
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("UD_Manual").Index)
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("Porc_Manual").Index)
            End If
        Next
        Return result
    End Function

    Private Sub bt_avance_porc_manaual_Click(sender As Object, e As EventArgs) Handles bt_anadir_porc.Click
        MsgBox(avance_porc_manual())
    End Sub

    ''' <summary>
    ''' Writes nud_porc's value unchanged into Porc_Manual for every row that has a UD. Unlike
    ''' avance_ud_manual it is not divided by 100, so 40 stays 40.
    ''' </summary>
    Public Function avance_porc_manual() As String
        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim result = "Valores actualizados"
        Dim dt_ As New DataGridView
        For Each ctrl As DataGridView In objetos_.ObtenerControles(Of DataGridView)(gb_datos)
            dt_ = ctrl
            Exit For
        Next
        Dim nud As Decimal = nud_porc.Value
        If dt_.Columns.Contains("Porc_Manual") = False Then
            result = "Proceso cancelado"
            Return result
        End If
        For Each row As DataGridViewRow In dt_.Rows
            If IsDBNull(row.Cells("UD").Value) = False Then
                row.Cells("Porc_Manual").Value = nud
                objetos_.formulacion_manual_certificacion(dt_, row.Index, dt_.Columns("Porc_Manual").Index)
            End If
        Next

        Return result
    End Function

#End Region


#Region "TOTALES"
    ''' <summary>
    ''' The vista text boxes are always filled; when vista is False the proy text boxes get the same
    ''' values as well. ToString("C2") uses the current culture's currency symbol and two decimals.
    ''' </summary>
    Sub calculo_totales(total_ejecutado As Decimal, total_certificado As Decimal, certificado_anterior As Decimal, importe_periodo As Decimal, anticipo_amortizado As Decimal, total_a_cobrar As Decimal, total_estimado As Decimal)

        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)

        If vista = True Then
            tb_vista_ejecutado.Text = total_ejecutado.ToString("C2")
            tb_vista_certificado.Text = total_certificado.ToString("C2")
            tb_vista_cert_anterior.Text = certificado_anterior.ToString("C2")
            tb_vista_periodo.Text = importe_periodo.ToString("C2")
            tb_vista_anticipo.Text = anticipo_amortizado.ToString("C2")
            tb_vista_a_cobrar.Text = total_a_cobrar.ToString("C2")
            tb_vista_estimado.Text = total_estimado.ToString("C2")
        Else
            tb_proy_ejecutado.Text = total_ejecutado.ToString("C2")
            tb_proy_certificado.Text = total_certificado.ToString("C2")
            tb_proy_cert_anterior.Text = certificado_anterior.ToString("C2")
            tb_proy_periodo.Text = importe_periodo.ToString("C2")
            tb_proy_anticipo.Text = anticipo_amortizado.ToString("C2")
            tb_proy_a_cobrar.Text = total_a_cobrar.ToString("C2")
            tb_proy_estimado.Text = total_estimado.ToString("C2")

            tb_vista_ejecutado.Text = total_ejecutado.ToString("C2")
            tb_vista_certificado.Text = total_certificado.ToString("C2")
            tb_vista_cert_anterior.Text = certificado_anterior.ToString("C2")
            tb_vista_periodo.Text = importe_periodo.ToString("C2")
            tb_vista_anticipo.Text = anticipo_amortizado.ToString("C2")
            tb_vista_a_cobrar.Text = total_a_cobrar.ToString("C2")
            tb_vista_estimado.Text = total_estimado.ToString("C2")
        End If

        Dim dt_ As New DataGridView
        For Each ctrl As DataGridView In objetos_.ObtenerControles(Of DataGridView)(gb_datos)
            dt_ = ctrl
            Exit For
        Next

        ' Colours each row's UD_c cell IndianRed when it exceeds the manual amount, and clears the
        ' colour otherwise.
        For Each fila As DataGridViewRow In dt_.Rows

            ' DBNull cells count as 0, and Val parses the text form of the cell value.
            Dim ud_c As Double = Val(IIf(IsDBNull(dt_.Rows(fila.Index).Cells("UD_c").Value), 0, dt_.Rows(fila.Index).Cells("UD_c").Value))
            Dim ud_estimado As Double = Val(IIf(IsDBNull(dt_.Rows(fila.Index).Cells("UD").Value), 0, dt_.Rows(fila.Index).Cells("UD").Value))
            Dim ud_manual = Val(IIf(IsDBNull(dt_.Rows(fila.Index).Cells("UD_Manual").Value), 0, dt_.Rows(fila.Index).Cells("UD_Manual").Value))

            ' The right-hand test alone already covers the left one, so the outcome depends only
            ' on ud_c > ud_manual. For example, a UD_c of 5 with an empty UD_Manual (0) turns red
            ' whatever UD holds.
            If (ud_c > ud_estimado AndAlso ud_c > ud_manual) Or (ud_c > ud_manual) Then
                dt_.Rows(fila.Index).Cells("UD_c").Style.BackColor = Color.IndianRed
            Else
                dt_.Rows(fila.Index).Cells("UD_c").Style.BackColor = Color.Empty
            End If
        Next


    End Sub
#End Region

#Region "GRID"
    ''' <summary>
    ''' Attaches dgvTextBox_KeyPress to the editing text box. Removing it first stops a reused
    ''' editing control from receiving the handler twice.
    ''' </summary>
    Private Sub dtg_certificacion2_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        ' Solo aplica si es un control de texto
        Dim tb As TextBox = TryCast(e.Control, TextBox)
        If tb IsNot Nothing Then
            RemoveHandler tb.KeyPress, AddressOf dgvTextBox_KeyPress
            AddHandler tb.KeyPress, AddressOf dgvTextBox_KeyPress
        End If
    End Sub

    ''' <summary>
    ''' A typed '.' becomes ','. After that, any key that is not a digit, a comma or a control key
    ''' such as backspace is swallowed, so signs and letters cannot be entered.
    ''' </summary>
    Private Sub dgvTextBox_KeyPress(sender As Object, e As KeyPressEventArgs)

        Dim tb As TextBox = CType(sender, TextBox)

        If e.KeyChar = "."c Then
            e.KeyChar = ","c
        End If

        If Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> ","c AndAlso Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Toggles the detail rows of a parent row when its Expand cell is clicked. The row's Tag holds
    ''' the state: "main" means collapsed and "expanded" means open.
    ''' </summary>
    Private Sub dtg_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        Dim dtg As New DataGridView
        dtg = sender

        ' Header clicks arrive with RowIndex or ColumnIndex -1.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        If dtg.Columns(e.ColumnIndex).Name <> "Expand" Then Exit Sub

        ' The grid must be bound through a BindingSource whose items are DataRowView; otherwise
        ' these casts throw.
        Dim bs As BindingSource = CType(dtg.DataSource, BindingSource)

        ' Accedemos a la fila actual desde el BindingSource
        Dim rowView As DataRowView = CType(bs.Item(e.RowIndex), DataRowView)

        ' Aseguramos propiedad Tag para saber si ya está expandido
        If dtg.Rows(e.RowIndex).Tag Is Nothing Then dtg.Rows(e.RowIndex).Tag = "main"

        If dtg.Rows(e.RowIndex).Tag = "main" Then
            ' The clicked row's id_preciario selects the detail rows. When the query returns none,
            ' the row stays collapsed.
            Dim id_preciario As Integer = CInt(rowView("id_preciario"))
            Dim dtDetalle As DataTable = CargarUnidadesPorContrato(id_preciario)
            If dtDetalle.Rows.Count = 0 Then
                MsgBox("No hay datos para expandir")
                Exit Sub
            End If
            ExpandRow(bs, dtg, e.RowIndex, dtDetalle)
        ElseIf dtg.Rows(e.RowIndex).Tag = "expanded" Then
            CollapseRow(bs, dtg, e.RowIndex)
        End If

    End Sub

    ''' <summary>
    ''' Copies each detail row into a new row of the bound DataTable, marked TipoFila "child". The
    ''' rows go one after another directly below rowIndex, so they keep the query's order. The
    ''' button image then changes to menos1.
    ''' </summary>
    Private Sub ExpandRow(bs As BindingSource, grid As DataGridView, rowIndex As Integer, dtDetalle As DataTable)
        Dim mainTable As DataTable = CType(bs.DataSource, DataTable) ' La tabla original

        ' Insertamos las nuevas filas en la tabla original
        Dim insertPos As Integer = rowIndex + 1

        For Each drChild As DataRow In dtDetalle.Rows
            Dim nueva As DataRow = mainTable.NewRow()
            nueva("TipoFila") = "child"
            nueva("descripcion") = "➜ Unidad " & drChild("id_contrato_unidad").ToString()

            nueva("UD_estimado") = drChild("UD_estimado")
            nueva("Total_estimado") = drChild("Total_estimado")


            nueva("UD") = drChild("UD")
            nueva("UD_c") = drChild("UD_c")
            nueva("importe_certificado") = drChild("importe_certificado")
            nueva("Porc_Avance") = drChild("Porc_Avance")
            nueva("id_preciario") = drChild("id_preciario")


            ' The grid row index is used as the table position. This lines up only while the
            ' BindingSource lists the table rows in their own order.
            mainTable.Rows.InsertAt(nueva, insertPos)
            insertPos += 1
        Next

        ' Actualizamos tag y botón
        grid.Rows(rowIndex).Cells("Expand").Value = My.Resources.menos1
        grid.Rows(rowIndex).Tag = "expanded"
    End Sub

    ''' <summary>
    ''' Removes consecutive child rows below the parent until it reaches a non-child row or the end.
    ''' pos never advances, because each removal shifts the next row into that position.
    ''' </summary>
    Private Sub CollapseRow(bs As BindingSource, grid As DataGridView, rowIndex As Integer)
        Dim pos As Integer = rowIndex + 1

        While pos < bs.Count AndAlso bs(pos)("TipoFila").ToString() = "child"
            bs.RemoveAt(pos)
        End While

        grid.Rows(rowIndex).Cells("Expand").Value = My.Resources.mas1
        grid.Rows(rowIndex).Tag = "main"
    End Sub

    ''' <summary>
    ''' Runs the query that consulta_certificacion builds for the given id through
    ''' Funciones.Consulta_datatable.
    ''' </summary>
    Private Function CargarUnidadesPorContrato(id_preciario As Integer) As DataTable
        Dim objetos_ As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dt As New DataTable
        dt = objetos_.Consulta_datatable(consulta_certificacion(id_preciario))
        Return dt
    End Function

    ''' <summary>
    ''' Child rows get a LightCyan background and an italic font. The font is set only when the row
    ''' has none yet, and parent rows are not restyled here.
    ''' </summary>
    Private Sub dtg_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grid As DataGridView = DirectCast(sender, DataGridView)
        If grid.Rows(e.RowIndex).DataBoundItem IsNot Nothing Then
            Dim drv As DataRowView = DirectCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If drv("TipoFila").ToString() = "child" Then
                grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.LightCyan
                If grid.Rows(e.RowIndex).DefaultCellStyle.Font Is Nothing Then
                    grid.Rows(e.RowIndex).DefaultCellStyle.Font = New Font(grid.Font, FontStyle.Italic)
                End If
            End If
        End If
    End Sub

#End Region


End Class
