' Five handlers restyle a DataGridView after data binding finishes. Each receives the grid as
' sender and changes it in place, so they share no state. Each first stripes rows by index parity,
' then walks the columns to hide id columns, align cells and set formats or widths. Some handlers
' then recolour cells or whole rows from status text. Striping runs first so that the later status
' colours override it, and any exception stops the remaining styling and shows a message box.
Option Explicit On

Imports MySqlConnector


Partial Public Class Funciones


  ''' <summary>
  ''' Styles a summary grid: first two columns stay as bound, every later column shows currency. The
  ''' grid itself is left editable, but each column is made read-only below, so cells still cannot
  ''' be edited.
  ''' </summary>
  Sub dgv_DataBindingComplete_resumen_asunto_contrato_estado(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
    Dim data As New DataGridView
    data = sender
    data.ReadOnly = False
    Try
      For Each fila As DataGridViewRow In data.Rows
        ' Parity comes from the last character of the row index, looked up in the string
        ' "0,2,4,6,8". Index 20 gives "0" and turns light blue; index 13 gives "3", which is not
        ' found, so it stays WhiteSmoke. A digit can never match a comma, so only even indexes
        ' match.
        If ("0,2,4,6,8").Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
          fila.DefaultCellStyle.BackColor = Color.LightBlue
        Else
          fila.DefaultCellStyle.BackColor = Color.WhiteSmoke

        End If
      Next fila
      For Each column As DataGridViewColumn In data.Columns
        ' IndexOf returns the same position as column.Index, so Columns(i) is this same column.
        Dim i As Integer = data.Columns.IndexOf(column)
        column.FillWeight = 100
        data.Columns(i).ReadOnly = True
        If column.Index > 1 Then
          ' "c2" formats numeric values as currency with two decimals in the current culture.
          ' Non-numeric values are shown unchanged.
          column.DefaultCellStyle.Format = "c2"
          column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        ' Hiding is matched on HeaderText, so these columns become visible again if their header
        ' text is changed before this runs.
        If column.HeaderText.ToString = "id_ot" Or column.HeaderText.ToString = "id_fichero_certificaciones" Or column.HeaderText.ToString = "id_asunto" Or column.HeaderText.ToString = "id_ot_datos_cliente" Then
          column.Visible = False
        End If

      Next column

    Catch ex As Exception
      ' Err.Description becomes the box title and Err.Number the message. Rows and columns not yet
      ' reached stay unstyled.
      MsgBox("Error numero: " & Err.Number, MsgBoxStyle.Critical, Err.Description)
    End Try
  End Sub
  ''' <summary>
  ''' Colours each cell by its own text value, then paints rows whose id_estado_activo is 3 red.
  ''' That last pass needs a column named id_estado_activo, or it throws into the Catch.
  ''' </summary>
  Sub dgv_DataBindingComplete_avances_uniones(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
    Dim data As New DataGridView
    data = sender
    data.ReadOnly = True
    Try
      For Each fila As DataGridViewRow In data.Rows
        If ("0,2,4,6,8").Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
          fila.DefaultCellStyle.BackColor = Color.LightBlue
        Else
          fila.DefaultCellStyle.BackColor = Color.WhiteSmoke

        End If
      Next fila
      For Each column As DataGridViewColumn In data.Columns
        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        If column.HeaderText.ToString = "id_union" Or column.HeaderText.ToString = "id_estado_activo" Then column.Visible = False
        For Each fila As DataGridViewRow In data.Rows
          ' Matching is exact and case-sensitive, so "marcado" would not match "Marcado". A DBNull
          ' value becomes an empty string and matches no case.
          Select Case fila.Cells(column.Index).Value.ToString
            ' An empty case: "no_requerido" cells keep the row's stripe colour.
            Case Is = "no_requerido"
            Case Is = "Marcado" : fila.Cells(column.Index).Style.BackColor = Color.PaleVioletRed
            Case Is = "Remesa" : fila.Cells(column.Index).Style.BackColor = Color.DarkOrange
            Case Is = "ensayado" : fila.Cells(column.Index).Style.BackColor = Color.BlueViolet
            Case Is = "rechazado" : fila.Cells(column.Index).Style.BackColor = Color.Red
            Case Is = "Liberado" : fila.Cells(column.Index).Style.BackColor = Color.PaleGreen
            Case Is = "sin planificar" : fila.Cells(column.Index).Style.BackColor = Color.GreenYellow
            Case Is = "prefabricacion" : fila.Cells(column.Index).Style.BackColor = Color.Maroon
            Case Is = "montado" : fila.Cells(column.Index).Style.BackColor = Color.NavajoWhite
            Case Is = "soldado" : fila.Cells(column.Index).Style.BackColor = Color.DarkGreen
            Case Is = "cortado" : fila.Cells(column.Index).Style.BackColor = Color.IndianRed
            Case Is = "trat_term" : fila.Cells(column.Index).Style.BackColor = Color.CadetBlue
            Case Is = "pintado" : fila.Cells(column.Index).Style.BackColor = Color.DarkBlue
          End Select
        Next fila
      Next column

      For Each fila As DataGridViewRow In data.Rows
        ' Setting the row default only shows on cells without their own Style colour. Cells
        ' coloured by status above keep that colour, since a cell style outranks the row default.
        If fila.Cells("id_estado_activo").Value.ToString = "3" Then
          fila.DefaultCellStyle.BackColor = Color.Red
        End If

      Next fila
    Catch ex As Exception
      MsgBox("Error numero: " & Err.Number, MsgBoxStyle.Critical, Err.Description)
    End Try

  End Sub
  ''' <summary>
  ''' Colours by the row's "Estado" value rather than each cell's value. Every column's cell in that
  ''' row gets the same colour, so the status effectively paints the whole row, hidden columns
  ''' included.
  ''' </summary>
  Sub dgv_DataBindingComplete_datos_uniones(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
    Dim data As New DataGridView
    data = sender
    data.ReadOnly = True
    Try
      For Each fila As DataGridViewRow In data.Rows
        If ("0,2,4,6,8").Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
          fila.DefaultCellStyle.BackColor = Color.LightBlue
        Else
          fila.DefaultCellStyle.BackColor = Color.WhiteSmoke

        End If
      Next fila
      For Each column As DataGridViewColumn In data.Columns
        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        If column.HeaderText.ToString = "orden" Or column.HeaderText.ToString = "id_end_remesa" Or column.HeaderText.ToString = "id_end_informe" Or column.HeaderText.ToString = "id_end_requerido" Then column.Visible = False
        For Each fila As DataGridViewRow In data.Rows
          ' Needs a column named "Estado". For a row whose Estado is "soldado", every cell in the
          ' row turns DarkGreen as the column loop passes over it.
          Select Case fila.Cells("Estado").Value.ToString
            Case Is = "no_requerido"
            Case Is = "Marcado" : fila.Cells(column.Index).Style.BackColor = Color.PaleVioletRed
            Case Is = "Remesa" : fila.Cells(column.Index).Style.BackColor = Color.DarkOrange
            Case Is = "ensayado" : fila.Cells(column.Index).Style.BackColor = Color.BlueViolet
            Case Is = "rechazado" : fila.Cells(column.Index).Style.BackColor = Color.Red
            Case Is = "Liberado" : fila.Cells(column.Index).Style.BackColor = Color.PaleGreen
            Case Is = "sin planificar" : fila.Cells(column.Index).Style.BackColor = Color.GreenYellow
            Case Is = "prefabricacion" : fila.Cells(column.Index).Style.BackColor = Color.Maroon
            Case Is = "montado" : fila.Cells(column.Index).Style.BackColor = Color.NavajoWhite
            Case Is = "soldado" : fila.Cells(column.Index).Style.BackColor = Color.DarkGreen
            Case Is = "cortado" : fila.Cells(column.Index).Style.BackColor = Color.IndianRed
            Case Is = "trat_term" : fila.Cells(column.Index).Style.BackColor = Color.CadetBlue
            Case Is = "pintado" : fila.Cells(column.Index).Style.BackColor = Color.DarkBlue
          End Select
        Next fila
      Next column

    Catch ex As Exception
      MsgBox("Error numero: " & Err.Number, MsgBoxStyle.Critical, Err.Description)
    End Try

  End Sub
  ''' <summary>
  ''' Production-progress grid: hides id_union, renames the spool header, then colours whole rows by
  ''' the estado_actual value.
  ''' </summary>
  Sub dgv_DataBindingComplete_avances_produccion_uniones(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
    Dim data As New DataGridView
    data = sender
    data.ReadOnly = True
    Try
      For Each fila As DataGridViewRow In data.Rows
        If ("0,2,4,6,8").Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
          fila.DefaultCellStyle.BackColor = Color.LightBlue
        Else
          fila.DefaultCellStyle.BackColor = Color.WhiteSmoke

        End If
      Next fila
      For Each column As DataGridViewColumn In data.Columns
        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' OrElse checks Name as well as HeaderText, so the column is found even when its header
        ' text differs from its name.
        If column.Name = "id_union" OrElse column.HeaderText = "id_union" Then
          column.Visible = False
        ElseIf column.Name = "spool" OrElse column.HeaderText = "spool" Then
          column.HeaderText = "Spool"
        End If
      Next column
      ' A second pass runs after the header rename, and estado_actual is found by HeaderText.
      ' Renaming that header in the first pass would stop the row colouring.
      For Each column As DataGridViewColumn In data.Columns
        If column.HeaderText.ToString = "estado_actual" Then

          For Each fila As DataGridViewRow In data.Rows
            ' Sets the row default, which replaces the stripe colour for matched rows. Unmatched
            ' values keep the stripe. The labels here are lower case ("liberado"), unlike the
            ' other handlers' "Liberado", and the match is case-sensitive.
            Select Case fila.Cells(column.Index).Value.ToString
              Case Is = "no iniciado" : fila.DefaultCellStyle.BackColor = Color.Wheat
              Case Is = "cortado" : fila.DefaultCellStyle.BackColor = Color.DarkRed
              Case Is = "biselado" : fila.DefaultCellStyle.BackColor = Color.PaleVioletRed
              Case Is = "punteado" : fila.DefaultCellStyle.BackColor = Color.BlueViolet
              Case Is = "rechazado" : fila.DefaultCellStyle.BackColor = Color.Red
              Case Is = "liberado" : fila.DefaultCellStyle.BackColor = Color.PaleTurquoise
              Case Is = "soldado" : fila.DefaultCellStyle.BackColor = Color.PaleGreen
              Case Is = "trat_term" : fila.DefaultCellStyle.BackColor = Color.Maroon
              Case Is = "pintado" : fila.DefaultCellStyle.BackColor = Color.FloralWhite
              Case Is = "bridado" : fila.DefaultCellStyle.BackColor = Color.PaleGreen
              Case Is = "apretado" : fila.DefaultCellStyle.BackColor = Color.PaleTurquoise
            End Select
          Next fila
        End If
      Next column
    Catch ex As Exception
      MsgBox("Error numero: " & Err.Number, MsgBoxStyle.Critical, Err.Description)
    End Try

  End Sub
  ''' <summary>
  ''' Equipment summary grid: hides id_fase_aplicada, centres every column, makes each column
  ''' read-only and widens cod_equipo.
  ''' </summary>
  Sub dgv_DataBindingComplete_resumen_avances_produccion_equipos(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
    Dim data As New DataGridView
    data = sender
    data.ReadOnly = True
    Try
      For Each fila As DataGridViewRow In data.Rows
        If ("0,2,4,6,8").Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
          fila.DefaultCellStyle.BackColor = Color.LightBlue
        Else
          fila.DefaultCellStyle.BackColor = Color.WhiteSmoke

        End If
      Next fila

      For Each column As DataGridViewColumn In data.Columns
        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        If column.HeaderText.ToString = "id_fase_aplicada" Then column.Visible = False
      Next column
      For Each column As DataGridViewColumn In data.Columns
        Dim i As Integer = data.Columns.IndexOf(column)
        ' Every column is first reset to weight 100, so only cod_equipo ends up different. In Fill
        ' sizing mode, with cod_equipo plus four other visible columns, it takes 300 of 700
        ' weight, about 43% of the width.
        column.FillWeight = 100
        data.Columns(i).ReadOnly = True
        Dim colum As String = column.HeaderText
        ' Matched on HeaderText, so a renamed header would leave cod_equipo at weight 100.
        Select Case colum
          Case Is = "cod_equipo"
            column.FillWeight = 300

        End Select

      Next column

    Catch ex As Exception
      MsgBox("Error numero: " & Err.Number, MsgBoxStyle.Critical, Err.Description)
    End Try

  End Sub

End Class
