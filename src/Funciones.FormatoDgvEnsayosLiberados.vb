' Three handlers restyle a DataGridView once its data binding completes. Each takes the grid as
' sender and makes it read-only. It then stripes rows by the parity of their index, centers and
' locks every column, and sets width share, visibility and, in one handler, display order by
' matching header text. The released-tests handler then colors each "END" cell by comparing the
' two slash-separated parts of its value, and tints rows whose estado is "Liberado". The breakdown
' handler tints rows whose comb_lib is "0". Any exception inside the Try stops the remaining
' styling and shows Err's number and description in a message box.
Imports System.Net.Mail
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports iTextSharp
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Public Class Funciones

    Public Sub dgv_DataBindingComplete_check_list_bridas(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)

        Dim dgv_coloreada As New DataGridView

        ' The grid is marked read-only before the Try, so it stays locked even if the styling
        ' below fails.
        dgv_coloreada = sender
        dgv_coloreada.ReadOnly = True

        Try

            For Each row As DataGridViewRow In dgv_coloreada.Rows

                ' Only the last digit of the row index is tested, which decides parity. Row 12
                ' gives "2", found in "0,2,4,6,8", so it is LightBlue. Row 13 gives "3", so it is
                ' WhiteSmoke. The commas never match because the tested substring is always one
                ' digit.
                Select Case "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1))

                    Case True

                        row.DefaultCellStyle.BackColor = Color.LightBlue

                    Case Else

                        row.DefaultCellStyle.BackColor = Color.WhiteSmoke

                End Select

            Next

            For Each column As DataGridViewColumn In dgv_coloreada.Columns

                ' IndexOf returns the loop column's own position, so Columns(ih) is the same
                ' column object as column.
                Dim ih As Integer = dgv_coloreada.Columns.IndexOf(column)
                dgv_coloreada.Columns(ih).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv_coloreada.Columns(ih).ReadOnly = True

                ' Branches are chosen by header text, so renaming a source column or caption moves
                ' that column into Case Else.
                Select Case dgv_coloreada.Columns(ih).HeaderText

                    Case "cod_isometrico"

                        ' FillWeight is relative to the other columns, so 400 against 100 gives
                        ' cod_isometrico four times the share of width when the grid fills its
                        ' width.
                        dgv_coloreada.Columns(ih).FillWeight = 400

                    Case "id_isometrico"

                        dgv_coloreada.Columns(ih).FillWeight = 100
                        ' Hidden columns remain part of the grid, and their cell values can still
                        ' be read from the rows.
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "id_union"

                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "f_chkl"

                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "tie_in"

                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "n_unidad"

                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case Else

                        dgv_coloreada.Columns(ih).FillWeight = 100

                End Select

            Next

        Catch ex As Exception
            ' In a Catch block, Err reflects the caught exception, so the message shows its number
            ' and description.
            MsgBox("Error numero: " & Err.Number & " " &
                           Err.Description)
        End Try


    End Sub

    Public Sub dgv_DataBindingComplete_ensayos_liberados(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)

        Dim dgv_coloreada As New DataGridView
        ' encontrado is never changed, so it stays True for the inner Select Case below.
        Dim encontrado As Boolean = True

        dgv_coloreada = sender
        dgv_coloreada.ReadOnly = True

        Try

            For Each row As DataGridViewRow In dgv_coloreada.Rows

                ' This uses the same last-digit parity test as the flange checklist handler, but
                ' even rows are LightGray instead of LightBlue.
                Select Case "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1))

                    Case True

                        row.DefaultCellStyle.BackColor = Color.LightGray

                    Case Else

                        row.DefaultCellStyle.BackColor = Color.WhiteSmoke

                End Select

            Next

            For Each column As DataGridViewColumn In dgv_coloreada.Columns

                Dim ih As Integer = dgv_coloreada.Columns.IndexOf(column)
                dgv_coloreada.Columns(ih).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv_coloreada.Columns(ih).ReadOnly = True

                Select Case dgv_coloreada.Columns(ih).HeaderText

                    Case "cod_unidad"

                        ' Setting DisplayIndex shifts the other columns. cod_isometrico and linea
                        ' both request 1, so the final order depends on the order in which the
                        ' columns are visited, and the later assignment wins.
                        dgv_coloreada.Columns(ih).DisplayIndex = 0
                        dgv_coloreada.Columns(ih).FillWeight = 275
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "cod_isometrico"

                        dgv_coloreada.Columns(ih).DisplayIndex = 1
                        dgv_coloreada.Columns(ih).FillWeight = 325

                    Case "linea"
                        dgv_coloreada.Columns(ih).DisplayIndex = 1
                        dgv_coloreada.Columns(ih).FillWeight = 275

                    Case "estado"
                        dgv_coloreada.Columns(ih).DisplayIndex = 2
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    Case "id_isometrico"
                        ' Display index 17 requires at least 18 columns. If the grid has fewer,
                        ' the assignment throws, and the Catch ends all styling that follows.
                        dgv_coloreada.Columns(ih).DisplayIndex = 17
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "id_linea"
                        dgv_coloreada.Columns(ih).DisplayIndex = 17
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "ult_f_trabajo"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 3

                    Case "FAB BW"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 4

                    Case "FAB SW"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 5

                    Case "FAB SP"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 6

                    Case "FAB BR"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 7

                    Case "END BW Rx"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 8

                    Case "END BW Durezas"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 9

                    Case "END SW Rx"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 10

                    Case "END SW LP_Final"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 11

                    Case "END SW Durezas"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 12

                    Case "END SP LP_Final"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        ' For SP and BR, Durezas is placed before LP_Final (13 before 14, 15
                        ' before 16), the reverse of the order of these cases.
                        dgv_coloreada.Columns(ih).DisplayIndex = 14

                    Case "END SP Durezas"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 13

                    Case "END BR LP_Final"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 16

                    Case "END BR Durezas"
                        dgv_coloreada.Columns(ih).FillWeight = 100
                        dgv_coloreada.Columns(ih).DisplayIndex = 15

                End Select

            Next

            For Each dgv_column As DataGridViewColumn In dgv_coloreada.Columns

                ' The match is case-sensitive, and it catches any header containing "END", so
                ' every "END ..." test column is colored here.
                If dgv_column.HeaderText.ToString.Contains("END") Then

                    For Each row As DataGridViewRow In dgv_coloreada.Rows

                        Dim cell As DataGridViewCell = row.Cells(dgv_column.Index)
                        If Not (cell Is Nothing) Then
                            ' Cells holding database nulls keep their row color.
                            If Not (Convert.IsDBNull(cell.Value)) Then
                                ' The value must contain a "/". Without one, index 1 is out of
                                ' range, and the exception stops the rest of the styling.
                                Dim primera_fecha As String = cell.Value.Split("/")(0)
                                Dim segunda_fecha As String = cell.Value.Split("/")(1)

                                Dim fecha_cumplida As Boolean = False

                                ' Both parts are strings, so they are compared character by
                                ' character, not as numbers or dates. "3/12" gives "3" >= "12",
                                ' which is True. "10/9" gives False, because "1" sorts before "9".
                                If primera_fecha >= segunda_fecha Then
                                    fecha_cumplida = True
                                End If

                                ' Cell Style overrides the row's DefaultCellStyle, so these green
                                ' or red cells keep their color even when the row is tinted later.
                                Select Case fecha_cumplida
                                    Case True
                                        Select Case fecha_cumplida
                                            ' Because encontrado is True and this branch only runs
                                            ' when fecha_cumplida is True, the inner Case always
                                            ' matches, and a fulfilled cell turns PaleGreen.
                                            Case encontrado
                                                cell.Style.BackColor = Color.PaleGreen
                                        End Select
                                    Case Else
                                        cell.Style.BackColor = Color.PaleVioletRed
                                End Select

                            End If
                        End If
                    Next
                End If

            Next

            ' This runs after striping, so a Liberado row's PaleTurquoise replaces its stripe
            ' color, except in the END cells colored above.
            For Each dgv_column As DataGridViewColumn In dgv_coloreada.Columns

                If dgv_column.HeaderText.ToString() = "estado" Then

                    For Each row As DataGridViewRow In dgv_coloreada.Rows

                        Dim valor As String
                        ' A DBNull estado converts to an empty string, so the row keeps its
                        ' stripe.
                        valor = row.Cells(dgv_column.Index).Value.ToString
                        If valor = "Liberado" Then
                            row.DefaultCellStyle.BackColor = Color.PaleTurquoise
                        End If
                    Next
                End If

            Next


        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " &
                           Err.Description)
        End Try

    End Sub

    Public Sub dgv_DataBindingComplete_desglose_ensayos_liberados(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)

        Dim dgv_coloreada As New DataGridView

        dgv_coloreada = sender
        dgv_coloreada.ReadOnly = True

        Try

            For Each row As DataGridViewRow In dgv_coloreada.Rows

                ' This is the same parity striping as in the checklist handler: LightBlue for even
                ' indexes and WhiteSmoke for odd ones.
                Select Case "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1))

                    Case True

                        row.DefaultCellStyle.BackColor = Color.LightBlue

                    Case Else

                        row.DefaultCellStyle.BackColor = Color.WhiteSmoke

                End Select

            Next

            For Each column As DataGridViewColumn In dgv_coloreada.Columns

                Dim ih As Integer = dgv_coloreada.Columns.IndexOf(column)
                dgv_coloreada.Columns(ih).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv_coloreada.Columns(ih).ReadOnly = True

                Select Case dgv_coloreada.Columns(ih).HeaderText

                    ' Visible columns get weights of 250, 150 or 125, against 100 for unlisted
                    ' ones, so the specification and test-type text get the widest share.
                    Case "especificacion"
                        dgv_coloreada.Columns(ih).FillWeight = 250

                    Case "tipo_end"
                        dgv_coloreada.Columns(ih).FillWeight = 250

                    Case "tipo_union"
                        dgv_coloreada.Columns(ih).FillWeight = 150

                    Case "total"
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    Case "liberada"
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    Case "porcentaje"
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    Case "requeridos"
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    Case "comb_lib"
                        dgv_coloreada.Columns(ih).FillWeight = 125

                    ' Identifier and grouping columns are only hidden. Their FillWeight is left
                    ' unchanged, and their values remain in the rows.
                    Case "id_isometrico"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "id_linea"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "comb_definida"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "comb_sistema"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "comb_sin_end"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "combinacion_agrupada"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "linea"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "cod_especificacion"
                        dgv_coloreada.Columns(ih).Visible = False

                    Case "id_tipo_union"
                        dgv_coloreada.Columns(ih).Visible = False

                    ' Any column not listed above, including new ones, is shown at the base weight
                    ' of 100.
                    Case Else
                        dgv_coloreada.Columns(ih).FillWeight = 100

                End Select

            Next

            ' This runs after the stripes, so a row whose comb_lib is zero turns PaleVioletRed
            ' across the whole row.
            For Each dgv_column As DataGridViewColumn In dgv_coloreada.Columns

                If dgv_column.HeaderText.ToString() = "comb_lib" Then

                    For Each row As DataGridViewRow In dgv_coloreada.Rows

                        Dim valor As String
                        ' The value is compared in its string form. A numeric 0 gives "0" and
                        ' matches, but a formatted value such as "0.00" does not.
                        valor = row.Cells(dgv_column.Index).Value.ToString
                        If valor = "0" Then
                            row.DefaultCellStyle.BackColor = Color.PaleVioletRed
                        End If
                    Next
                End If

            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " &
                           Err.Description)
        End Try

    End Sub

End Class
