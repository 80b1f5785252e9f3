' Formats DataGridView grids once their data binding has finished, with one handler for each kind
' of grid, each matching the DataBindingComplete event signature. Each handler takes the grid from
' sender and walks its columns, matching exact header text to hide identifier columns or to set
' fill weight, width, display order, read-only state and number format. Several handlers first
' walk the rows to colour them, either alternating by index or to flag particular rows. The
' handlers share no state, and they only act on the columns and rows present when the event fires.
' Any exception stops the handler part way through and is reported in a message box with the Err
' number and description.
Imports System.Net.Mail
Imports JalnoVio.cl_adm_usuarios
Imports MySqlConnector
Imports iTextSharp.text.pdf
Imports Renci.SshNet
Imports iTextSharp.text
Imports JalnoVio.fn_correo_grupos
Imports System.Runtime.InteropServices
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Drawing
Imports PdfSharp
Imports Document = iTextSharp.text.Document
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Partial Public Class Funciones

    ''' <summary>
    ''' Hides the code and id columns and spreads the width by fill weight. With the Case Else
    ''' weight of 75, an "oficial" column at 200 gets about 2.67 times the share of an unlisted
    ''' column.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_ocultar_columna_casar_ot_horas(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        Try
            For Each c As DataGridViewColumn In dgv.Columns
                Dim i As Integer = dgv.Columns.IndexOf(c)
                ' Header matching is exact and case-sensitive, so a column whose query alias
                ' differs in any character stays visible.
                If c.HeaderText.ToString = "cod_empleado" Or c.HeaderText.ToString = "id_ot" Or c.HeaderText.ToString = "id_asunto" Or c.HeaderText.ToString = "cod_responsable" Or c.HeaderText.ToString = "id_parte_horas" Then
                    c.Visible = False
                End If
                ' Hidden columns also fall through here and receive a weight, but a hidden column
                ' takes up no space.
                Select Case dgv.Columns(i).HeaderText
                    Case "oficial"
                        dgv.Columns(i).FillWeight = 200
                    Case "responsable"
                        dgv.Columns(i).FillWeight = 200
                    Case "subido"
                        dgv.Columns(i).FillWeight = 100
                    Case "fecha"
                        dgv.Columns(i).FillWeight = 100
                    Case Else
                        dgv.Columns(i).FillWeight = 75
                End Select
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Paints a row red when its cod_ot text contains "ot" or it has no supervisor. It then hides
    ''' the id columns and narrows two wide text columns.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_ocultar_columna_revisar_partes_cliente(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        Try
            For Each fila As DataGridViewRow In dgv.Rows
                ' The uncommitted new row is skipped because its cells hold no data. Contains is
                ' case-sensitive, so "OT" does not mark a row. A grid without a cod_ot or
                ' cod_supervisor column throws on the first data row and goes to the catch, so the
                ' column loop below never runs.
                If Not fila.IsNewRow AndAlso (fila.Cells("cod_ot").Value.ToString.Contains("ot") Or IsDBNull(fila.Cells("cod_supervisor").Value) = True) Then
                    fila.DefaultCellStyle.BackColor = Color.IndianRed
                End If
            Next

            For Each c As DataGridViewColumn In dgv.Columns
                If c.HeaderText.ToString = "id_ot" Or c.HeaderText.ToString = "id_parte_datos" Or c.HeaderText.ToString = "id_parte_horas" Then
                    c.Visible = False
                End If
                ' A width of 40 pixels is applied only to the name and client-category columns.
                ' Every other column keeps the width it already had.
                If c.HeaderText = "nombre_completo" Or c.HeaderText = "categoria_cliente" Then
                    Dim i = dgv.Columns.IndexOf(c)
                    dgv.Columns(i).Width = 40
                End If
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    Public Sub dgv_DataBindingComplete_ocultar_columna_documentacion_ot(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        ' Header height is set before the Try, so it still applies if the column loop fails.
        dgv.ColumnHeadersHeight = 25
        Try
            For Each c As DataGridViewColumn In dgv.Columns
                If c.HeaderText.ToString = "id_documento" Or c.HeaderText.ToString = "observaciones" Then
                    c.Visible = False
                End If
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Alternates row shading, then orders, weights and hides the columns of a report grid.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_end_remesas_informes(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        Try

            For Each fila As DataGridViewRow In dgv.Rows
                ' Uses the last digit of the row index to test for an even row. Index 20 ends in
                ' "0" and turns LightGray, while index 13 ends in "3" and turns WhiteSmoke. Commas
                ' in the search string never match, because the tested substring is always a
                ' single digit.
                If "0,2,4,6,8".Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
                    fila.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            ' Display indices are set in the order the columns sit in the collection. Changing one
            ' column's DisplayIndex shifts the others, so the final visual order can depend on
            ' that collection order.
            For Each c As DataGridViewColumn In dgv.Columns
                Dim i As Integer = dgv.Columns.IndexOf(c)

                Select Case dgv.Columns(i).HeaderText
                    Case "asunto"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 0
                    Case "cod_unidad"
                        ' The minimum width keeps the unit and line columns at 250 pixels or more,
                        ' however the fill weights share out the remaining space.
                        dgv.Columns(i).MinimumWidth = 250
                        dgv.Columns(i).FillWeight = 600
                        dgv.Columns(i).DisplayIndex = 1
                    Case "Línea"
                        dgv.Columns(i).MinimumWidth = 250
                        dgv.Columns(i).DisplayIndex = 2

                        dgv.Columns(i).FillWeight = 600
                    Case "item"
                        dgv.Columns(i).DisplayIndex = 3
                        dgv.Columns(i).FillWeight = 120
                    Case "Nº Unión"
                        dgv.Columns(i).FillWeight = 120
                        dgv.Columns(i).DisplayIndex = 4
                    Case "Tamaño"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 5
                    Case "tipo_union"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 6
                    Case "cod_ubicacion"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 7
                    Case "schedule"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 8
                    Case "material"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 9
                    Case "Soldador"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 10
                    Case "fecha_end"
                        dgv.Columns(i).FillWeight = 100
                        dgv.Columns(i).DisplayIndex = 11
                    ' Id columns are hidden and given no display position, so they do not take a
                    ' slot in the 0–11 order above.
                    Case "id_asunto"
                        dgv.Columns(i).Visible = False
                    Case "id_isometrico"
                        dgv.Columns(i).Visible = False
                    Case "id_end_requerido"
                        dgv.Columns(i).Visible = False
                    Case "id_end_requerido_r_i"
                        dgv.Columns(i).Visible = False
                    Case "id_union"
                        dgv.Columns(i).Visible = False

                End Select
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Gives descriptive text columns a width of 70 and every other column 10. The internal id and
    ''' date columns are then hidden.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_ocultar_columna_desglose_ejecutado_ot(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        Try

            For Each c As DataGridViewColumn In dgv.Columns
                Select Case c.HeaderText
                    Case "comentario", "descripcion"
                        Dim i = dgv.Columns.IndexOf(c)
                        dgv.Columns(i).Width = 70
                    Case Else
                        Dim i = dgv.Columns.IndexOf(c)
                        dgv.Columns(i).Width = 10
                End Select
                ' Runs after the width Select, so hidden columns still receive a width. That width
                ' has no visible effect.
                If c.HeaderText.ToString = "id_norravex_ce_ejecutado" Or c.HeaderText.ToString = "id_preciario" Or c.HeaderText.ToString = "f_ejecutar" Then
                    c.Visible = False
                End If
            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Colours alternate rows light blue and makes "a certificar (Ud)" the only editable column.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_lineas_certificacion(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        ' The grid-level ReadOnly must be False, because a True value here would override the
        ' single column that is unlocked further down.
        dgv.ReadOnly = False
        Try
            For Each fila As DataGridViewRow In dgv.Rows
                If "0,2,4,6,8".Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
                    fila.DefaultCellStyle.BackColor = Color.LightBlue
                Else
                    fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            For Each c As DataGridViewColumn In dgv.Columns
                Dim i As Integer = dgv.Columns.IndexOf(c)

                ' Each column is reset to weight 100 and read-only before the Select overrides it.
                ' This keeps the result the same on every rebinding.
                c.FillWeight = 100
                dgv.Columns(i).ReadOnly = True
                Select Case c.HeaderText
                    Case "descripcion"
                        c.FillWeight = 400
                    Case "linea"
                        c.FillWeight = 50
                End Select

                If c.HeaderText.ToString = "id_ot" Or c.HeaderText.ToString = "id_unidad_equipo" Or c.HeaderText.ToString = "id_preciario" Or c.HeaderText.ToString = "orden" Or c.HeaderText.ToString = "partida" Or c.HeaderText.ToString = "id_contrato_unidad" Then
                    c.Visible = False
                End If
                ' Unlocks the one column the user may fill in. It has to come after the blanket
                ' ReadOnly above.
                If c.HeaderText.ToString = "a certificar (Ud)" Then
                    c.ReadOnly = False
                End If

            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Same striping and locking pattern as the certification lines, but no column is unlocked. The
    ''' grid therefore stays effectively read-only even though the grid-level flag is False.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_descarga_excel_cliente(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        dgv.ReadOnly = False
        Try
            For Each fila As DataGridViewRow In dgv.Rows
                If "0,2,4,6,8".Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
                    fila.DefaultCellStyle.BackColor = Color.LightBlue
                Else
                    fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            For Each c As DataGridViewColumn In dgv.Columns
                Dim i As Integer = dgv.Columns.IndexOf(c)

                c.FillWeight = 100
                dgv.Columns(i).ReadOnly = True
                Select Case c.HeaderText
                    Case "Descrip. Trabajo"
                        c.FillWeight = 300
                    Case "Denominación"
                        c.FillWeight = 200
                    Case "Estado"
                        c.FillWeight = 150
                    Case "Importe"
                        ' "c2" shows a currency value with two decimals in the current culture. It
                        ' only changes values of a formattable numeric type, so an amount that
                        ' arrives as text is displayed unchanged.
                        c.DefaultCellStyle.Format = "c2"


                End Select

            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Striped, fully locked grid whose Case lists accept two header spellings per column. This
    ''' lets the same handler format result sets whose column names differ.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_certif_no_vinculadas_con_ot(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = New DataGridView
        dgv = sender
        dgv.ReadOnly = False
        Try
            For Each fila As DataGridViewRow In dgv.Rows
                If "0,2,4,6,8".Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
                    fila.DefaultCellStyle.BackColor = Color.LightBlue
                Else
                    fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            For Each c As DataGridViewColumn In dgv.Columns
                Dim i As Integer = dgv.Columns.IndexOf(c)

                c.FillWeight = 100
                dgv.Columns(i).ReadOnly = True
                Select Case c.HeaderText
                    Case "Descrip. Trabajo", "descripcion"
                        c.FillWeight = 300
                    Case "Estado"
                        c.FillWeight = 200
                    Case "Certificación", "certificacion"
                        c.FillWeight = 125
                    ' Money columns are formatted as currency and right-aligned, so their decimal
                    ' places line up down the column.
                    Case "Importe", "comprometido ot", "importe_certificado", "diferencia"
                        c.DefaultCellStyle.Format = "c2"
                        c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                End Select
                ' The id columns are hidden after the formatting step, so they still carry the
                ' default weight of 100. Hidden columns take no space, so this weight does not
                ' affect the layout.
                If c.HeaderText.ToString = "id_ot" Or c.HeaderText.ToString = "id_fichero_certificaciones" Or c.HeaderText.ToString = "id_asunto" Or c.HeaderText.ToString = "id_ot_datos_cliente" Then
                    c.Visible = False
                End If
            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
End Class
