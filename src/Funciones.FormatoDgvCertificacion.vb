' Formats DataGridViews once their data binding completes, and keeps running certification totals.
' Both binding handlers shade rows alternately, then walk the columns and set fill weight,
' visibility, number format, alignment and colour from each column's header text. The
' certification handler also locks every column except UD_Manual and Porc_Manual. It then sums
' four money columns over all data rows and raises TotalesActualizados with the results. The
' cell-end-edit handler passes the edited cell to formulacion_manual_certificacion and repeats the
' same summation, so the totals follow each manual edit; both paths raise the event from a Finally
' block, so listeners hear from them even after an error.
Partial Public Class Funciones


    ''' <summary>
    ''' Styles the released-schedules grid after binding. Sender is the grid itself and e is not
    ''' read, so this can be called directly as well as from DataBindingComplete.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_cronogramas_liberados(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)

        Dim dgv_CroLiberaMD As New DataGridView
        dgv_CroLiberaMD = sender
        Try

            For Each row As DataGridViewRow In dgv_CroLiberaMD.Rows

                Dim ListaFilasVertePastel As String = "0,2,4,6,8"

                ' Shades each row by the last digit of its index: index 14 ends in "4", which is
                ' in the list, so it gets LightGray; index 13 ends in "3", so it gets WhiteSmoke.
                ' The commas never match a digit, so this gives the same even/odd banding as the
                ' Mod 2 test in the certification handler.
                If ListaFilasVertePastel.Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then

                    row.DefaultCellStyle.BackColor = Color.LightGray

                Else

                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke

                End If

            Next

            ' Columns are matched by header text; any header not listed keeps its default fill
            ' weight and stays visible.
            For Each col As DataGridViewColumn In dgv_CroLiberaMD.Columns

                Dim columnIndex As Integer = dgv_CroLiberaMD.Columns.IndexOf(col)

                Dim cabecera As String = dgv_CroLiberaMD.Columns(columnIndex).HeaderText

                Select Case cabecera

                    Case "cod_unidad", "cod_zona_solvirel", "cod_elevacion_solvirel"

                        dgv_CroLiberaMD.Columns(columnIndex).FillWeight = 75

                    Case "id_isometrico"

                        dgv_CroLiberaMD.Columns(columnIndex).FillWeight = 100
                        ' id_isometrico still gets a fill weight but is hidden, so its value stays
                        ' available to code reading the row while taking no width on screen.
                        dgv_CroLiberaMD.Columns(columnIndex).Visible = False

                    Case "cod_isometrico"

                        dgv_CroLiberaMD.Columns(columnIndex).FillWeight = 100

                    Case "fecha_spool", "fecha_soportes", "fecha_fabricable"

                        dgv_CroLiberaMD.Columns(columnIndex).FillWeight = 75

                End Select

            Next

        Catch ex As Exception

            ' Any failure shows a message box and leaves the grid partly styled; nothing is
            ' rethrown to the caller.
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)

        End Try

    End Sub


    ''' <summary>
    ''' Styles the certification grid and computes its totals. Sender must be the bound grid and e
    ''' is not read. Every column access by name below assumes those columns exist in the bound
    ''' data.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_certificacion2(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)

        ' OBJETO DATAGRID SOBRE EL QUE SE TRABAJA
        Dim dgv_certificacion2 As New DataGridView
        dgv_certificacion2 = sender

        ' The totals are declared outside the Try so the Finally block can still raise them. After
        ' an error they hold whatever had been summed by then, or zeros if the error came before
        ' the summing loop.
        Dim udEjecutado As Decimal = 0
        Dim precioUnidades As Decimal = 0
        Dim unidadImporte As Decimal = 0
        Dim importeEjecutado As Decimal = 0
        Dim importeAvance As Decimal = 0
        Dim udAvance As Decimal = 0
        Dim importePendiente As Decimal = 0

        Try

            ' CALCULO DEL COLOR DE LAS FILAS (PAR O IMPAR)
            For Each row As DataGridViewRow In dgv_certificacion2.Rows
                If row.Index Mod 2 = 0 Then
                    row.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' DISEŃO QUE LLEVA CADA COLUMNA DEL DGV
            For Each col As DataGridViewColumn In dgv_certificacion2.Columns

                Dim columnIndex As Integer = dgv_certificacion2.Columns.IndexOf(col)

                ' INICIALIZA COMO READONLY TODOS LOS CAMPOS PARA SOLAMENTE ACTUALIZAR LOS QUE PERMITO EDICION DE FORMA MANUAL
                dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' Locking every column here, before the Select Case, lets the later pass unlock
                ' only the manual columns, whatever this pass assigns.
                dgv_certificacion2.Columns(columnIndex).ReadOnly = True


                ' This pass keys on HeaderText, while the editable pass below keys on Name. Both
                ' match the same strings only while headers keep the column names, as they do when
                ' columns are generated from the data source.
                Dim cabecera As String = dgv_certificacion2.Columns(columnIndex).HeaderText

                Select Case cabecera

                    Case "id_contrato_unidad"

                        dgv_certificacion2.Columns(columnIndex).Visible = False

                    Case "id_cert_linea"

                        dgv_certificacion2.Columns(columnIndex).Visible = False

                    Case "id_preciario"

                        dgv_certificacion2.Columns(columnIndex).Visible = False

                    Case "TipoFila"

                        dgv_certificacion2.Columns(columnIndex).Visible = False

                    Case "capitulo"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 150

                    Case "UNIDAD"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 150

                    Case "linea"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75

                    Case "descripcion"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 200

                    Case "precio_unitario"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        ' C2 shows currency with two decimals in the current culture, and right
                        ' alignment overrides the centre alignment set for all columns above.
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "C2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    Case "UD_estimado"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    Case "Total_estimado"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "C2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    Case "unidad_medida"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75

                    Case "UD"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        ' Colour groups: AliceBlue for UD, Porc_Avance and ejecutado_actual;
                        ' IndianRed for the _c columns and importe_certificado; LawnGreen for the
                        ' _a columns and importe_a_certificar.
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.AliceBlue

                    Case "Porc_Avance"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.AliceBlue

                    Case "UD_Manual"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                    Case "Porc_Manual"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65

                    Case "ejecutado_actual"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "C2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.AliceBlue

                    Case "UD_c"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.IndianRed

                    Case "porc_c"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.IndianRed

                    Case "importe_certificado"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "C2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.IndianRed

                    Case "UD_a"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.LawnGreen

                    Case "porc_a"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 65
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "N2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.LawnGreen

                    Case "importe_a_certificar"

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 75
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Format = "C2"
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        dgv_certificacion2.Columns(columnIndex).DefaultCellStyle.BackColor = Color.LawnGreen

                    ' Columns with an empty header get the narrowest weight in the grid.
                    Case ""

                        dgv_certificacion2.Columns(columnIndex).FillWeight = 25

                End Select

            Next

            ' COLUMNAS EDITABLES DE FORMA MANUAL
            ' se hace en 2 for each porque el orden de dise§ar la estructura de las columnas y definir las columnas editables es distinto
            '***************************************************************************************************************************************************************************************************************************************
            For Each Columnas As DataGridViewColumn In dgv_certificacion2.Columns

                Dim NombreColumna As String = Columnas.Name

                ' Only these two columns become editable. Their N2 format, right alignment and
                ' LightYellow fill are applied here, after the first pass, so Porc_Manual gets its
                ' number format only from this step.
                If NombreColumna = "UD_Manual" OrElse NombreColumna = "Porc_Manual" Then

                    Columnas.ReadOnly = False
                    Columnas.DefaultCellStyle.Format = "N2"
                    Columnas.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Columnas.DefaultCellStyle.BackColor = Color.LightYellow

                Else

                    Columnas.ReadOnly = True 'NO PERMITO ACTUALIZAR NINGUNA COLUMNA EXCEPTO LAS MANUALES

                End If

            Next

            ' ACTUALIZAR TOTALES DE LA CERTIFICACION
            '----------------------------------------------------------------------------------------------------------------------------------------------------
            For Each row As DataGridViewRow In dgv_certificacion2.Rows

                ' The new-row placeholder is skipped. In other rows, IsNumeric turns null, DBNull,
                ' blank or text cells into 0 instead of letting Convert.ToDecimal fail. A column
                ' name that is not in the grid still throws, and control goes to the Catch.
                If Not row.IsNewRow Then

                    ' OPERACIONES DE SUMATORIOS

                    precioUnidades += If(IsNumeric(row.Cells("Total_estimado").Value), Convert.ToDecimal(row.Cells("Total_estimado").Value), 0D)

                    udEjecutado += If(IsNumeric(row.Cells("ejecutado_actual").Value), Convert.ToDecimal(row.Cells("ejecutado_actual").Value), 0D)
                    unidadImporte += If(IsNumeric(row.Cells("importe_a_certificar").Value), Convert.ToDecimal(row.Cells("importe_a_certificar").Value), 0D)

                    importeEjecutado += If(IsNumeric(row.Cells("importe_certificado").Value), Convert.ToDecimal(row.Cells("importe_certificado").Value), 0D)

                End If
            Next

            'OPERACIONES DE ACTUALIZACION DE PORCENTAJES DE AVANCE
            importeAvance = unidadImporte - importeEjecutado
            ' Worked example: importe_a_certificar values of 100 and 50 with importe_certificado
            ' 30 give unidadImporte 150, importeEjecutado 30 and importeAvance 120. With udAvance
            ' fixed at 0, importePendiente is also 120.
            udAvance = 0
            ' The event passes its values in the order udEjecutado, unidadImporte,
            ' importeEjecutado, importeAvance, udAvance, importePendiente, precioUnidades.
            ' Handlers must follow that order, in which the Total_estimado sum comes last although
            ' it is computed first.
            importePendiente = importeAvance - udAvance

        Catch ex As Exception
            ' Errors are reported to the user and swallowed; execution continues into Finally,
            ' which still raises the totals.
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        Finally
            ' SE DISPARA SIEMPRE, tanto si hubo error como si no
            ' Aquķ se "empaquetan" los datos que se quieren pasar en el evento
            RaiseEvent TotalesActualizados(udEjecutado, unidadImporte, importeEjecutado, importeAvance, udAvance, importePendiente, precioUnidades)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the certification totals after a cell edit. It expects to be attached to the
    ''' grid's CellEndEdit, so that sender casts to that DataGridView.
    ''' </summary>
    Private Sub dgv_certificacion2_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)

        Dim dgv_certificacion2 As New DataGridView
        dgv_certificacion2 = CType(sender, DataGridView)
        Dim udEjecutado As Decimal = 0
        Dim precioUnidades As Decimal = 0
        Dim unidadImporte As Decimal = 0
        Dim importeEjecutado As Decimal = 0
        Dim importeAvance As Decimal = 0
        Dim udAvance As Decimal = 0
        Dim importePendiente As Decimal = 0
        Try

            ' The edited cell's row and column indices go to formulacion_manual_certificacion
            ' before summing, so any values it writes into the grid are included in the totals
            ' below.
            Dim filaIndex As Integer = e.RowIndex
            Dim columnaIndex As Integer = e.ColumnIndex

            ' ACTUALIZAR VALORES DE CANTIDAD MANUAL VIA MANUAL
            formulacion_manual_certificacion(dgv_certificacion2, filaIndex, columnaIndex)

            ' Same summation as the binding handler. Every edit rescans all rows, so the totals
            ' never depend on earlier results or on edit order.
            For Each row As DataGridViewRow In dgv_certificacion2.Rows

                If Not row.IsNewRow Then

                    ' OPERACIONES DE SUMATORIOS

                    precioUnidades += If(IsNumeric(row.Cells("Total_estimado").Value), Convert.ToDecimal(row.Cells("Total_estimado").Value), 0D)

                    udEjecutado += If(IsNumeric(row.Cells("ejecutado_actual").Value), Convert.ToDecimal(row.Cells("ejecutado_actual").Value), 0D)
                    unidadImporte += If(IsNumeric(row.Cells("importe_a_certificar").Value), Convert.ToDecimal(row.Cells("importe_a_certificar").Value), 0D)

                    importeEjecutado += If(IsNumeric(row.Cells("importe_certificado").Value), Convert.ToDecimal(row.Cells("importe_certificado").Value), 0D)

                End If
            Next


            'OPERACIONES DE ACTUALIZACION DE PORCENTAJES DE AVANCE
            importeAvance = unidadImporte - importeEjecutado
            ' Same derivation as after binding: importePendiente equals importeAvance because
            ' udAvance is 0.
            udAvance = 0
            importePendiente = importeAvance - udAvance


        Catch ex As Exception
            ' Failures in formulacion_manual_certificacion or in the summing show a message and
            ' stop further work on this edit.
            MsgBox("Error numero: " & Err.Number & " - " & Err.Description)
        Finally
            ' Raised even when the edit handling failed, carrying the sums reached before the
            ' error so listeners can refresh their displays.
            RaiseEvent TotalesActualizados(udEjecutado, unidadImporte, importeEjecutado, importeAvance, udAvance, importePendiente, precioUnidades)
        End Try


    End Sub

End Class
