' Formats DataGridViews once data binding completes, with one handler per grid type: a list of
' faults, circuit data and specification data. Each handler takes the sender grid, makes it
' read-only, shades even-indexed rows, then walks the columns to center them, lock them and adjust
' them according to their header text. The fault list also recolors open rows by type after the
' striping pass, so that color replaces the stripe. The circuit handler fixes the grid size and
' chains column display positions instead of setting fill weights. Any exception inside a handler
' is shown in a message box, and the formatting done before it stays in place.
Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.Drawing
Imports MySqlConnector
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices

Partial Public Class Funciones

    Public Sub dgv_DataBindingComplete_listado_faltas(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)


        ' Every change below is made on the grid that raised the event, since the variable is
        ' immediately pointed at the sender.
        Dim dgv As New DataGridView
        dgv = sender
        ' Set before the Try block, so the grid stays read-only even if the later formatting
        ' throws.
        dgv.ReadOnly = True

        Try

            ' Alternar colores de las filas
            For Each r As DataGridViewRow In dgv.Rows
                ' Stripes by the last digit of the row index as text. Index 12 gives "2", found in
                ' the list, so the row is DarkGray; index 7 gives "7", so the row is WhiteSmoke. A
                ' comma is never a digit, so this amounts to an even-index test.
                If "0,2,4,6,8".Contains(r.Index.ToString.Substring(r.Index.ToString.Length - 1, 1)) Then
                    r.DefaultCellStyle.BackColor = Color.DarkGray
                Else
                    r.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' Acceder a las columnas y hacerlas de solo lectura
            For Each i As DataGridViewColumn In dgv.Columns
                ' The column's position in the collection is used to address it; matching below is
                ' on HeaderText, not on the column's Name.
                Dim idxCol = dgv.Columns.IndexOf(i)
                dgv.Columns(idxCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv.Columns(idxCol).ReadOnly = True

                ' FillWeight values only set relative shares, and they affect width only when the
                ' grid's columns are in Fill auto-size mode. For example, descripcion at 250 is
                ' about 3.3 times as wide as a default column at 75.
                Select Case dgv.Columns(idxCol).HeaderText
                    Case "id_circ_faltas"
                        dgv.Columns(idxCol).Visible = False
                    Case "id_circuito"
                        dgv.Columns(idxCol).Visible = False
                    Case "cod_circuito"
                        dgv.Columns(idxCol).FillWeight = 100

                    Case "f_falta"
                        dgv.Columns(idxCol).FillWeight = 100

                    Case "tipo"
                        dgv.Columns(idxCol).FillWeight = 50

                    Case "origen"
                        dgv.Columns(idxCol).FillWeight = 75

                    Case "abierta_por"
                        dgv.Columns(idxCol).FillWeight = 150

                    Case "descripcion"
                        dgv.Columns(idxCol).FillWeight = 250

                    Case "resp_cierre"
                        dgv.Columns(idxCol).FillWeight = 150

                    Case "f_cierre"
                        dgv.Columns(idxCol).FillWeight = 100

                    Case "ok_calidad"
                        dgv.Columns(idxCol).FillWeight = 100

                    ' Any header not listed, including columns added later to the query, gets the
                    ' default weight of 75.
                    Case Else
                        dgv.Columns(idxCol).FillWeight = 75

                End Select
            Next

            ' Aplicar formato a las filas en función del valor de una columna
            For Each r As DataGridViewRow In dgv.Rows
                ' A row counts as open when ok_calidad converts to an empty string, as a DBNull
                ' value does. A Nothing value or a missing ok_calidad or tipo column raises an
                ' exception, which ends formatting at that row.
                Dim tamaño = r.Cells("ok_calidad").Value.ToString.Length
                If tamaño = 0 Then
                    Dim tipo = r.Cells("tipo").Value.ToString
                    ' This runs after the striping loop, so type A open rows become PaleVioletRed
                    ' and type B open rows become PaleGoldenrod over the stripe. Rows of other
                    ' types, and closed rows, keep their stripe.
                    Select Case tipo
                        Case "A"
                            r.DefaultCellStyle.BackColor = Color.PaleVioletRed
                        Case "B"
                            r.DefaultCellStyle.BackColor = Color.PaleGoldenrod

                    End Select

                End If

            Next


        Catch ex As Exception
            ' Err.Number and Err.Description describe the exception just caught; the remaining
            ' rows and columns are left unformatted.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)

        End Try

    End Sub

    Public Sub dgv_DataBindingComplete_datos_circuitos(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)


        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True
        ' Columns size to their header text. Docking is turned off so that the fixed 3500 by 400
        ' size takes effect rather than filling the parent.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.ColumnHeader
        dgv.Dock = DockStyle.None
        dgv.ScrollBars = ScrollBars.Both ' Habilita los scrollbars horizontal y vertical
        dgv.Width = 3500
        dgv.Height = 400
        Try

            ' Alternar colores de las filas
            For Each r As DataGridViewRow In dgv.Rows
                ' Same last-digit even-index stripe as the fault list, using LightGray here.
                If "0,2,4,6,8".Contains(r.Index.ToString.Substring(r.Index.ToString.Length - 1, 1)) Then
                    r.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    r.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' Acceder a las columnas y hacerlas de solo lectura
            For Each i As DataGridViewColumn In dgv.Columns
                Dim idxCol As Integer = dgv.Columns.IndexOf(i)
                With dgv.Columns(idxCol)
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .ReadOnly = True


                    ' These six assignments run again on every pass of the column loop, so they
                    ' hold no matter which column is processed first. If sistema, subsistema or
                    ' cod_circuito is missing from the grid, the lookup throws and the remaining
                    ' formatting is skipped. Freezing them at display positions 0 to 2 keeps them
                    ' visible during horizontal scrolling.
                    dgv.Columns("sistema").Frozen = True
                    dgv.Columns("sistema").DisplayIndex = 0
                    dgv.Columns("subsistema").Frozen = True
                    dgv.Columns("subsistema").DisplayIndex = 1
                    dgv.Columns("cod_circuito").Frozen = True
                    dgv.Columns("cod_circuito").DisplayIndex = 2

                    Select Case .HeaderText

                        Case "id_circuito"
                            .Visible = False


                        Case "id_contrato_unidad"
                            .Visible = False


                        Case "id_circuito1"
                            .Visible = False


                        Case "id_circuito2"
                            .Visible = False


                        ' From here on, each column is placed one past the display position of the
                        ' column it follows, forming a chain: with cod_circuito at 2, cod_unidad
                        ' goes to 3 and isos_x_circuito to 4. The predecessor's DisplayIndex is
                        ' read when this column is reached, so the result depends on the order
                        ' columns are visited. Each assignment also shifts the other columns'
                        ' positions. When the predecessor is absent, the column keeps its current
                        ' position.
                        Case "cod_unidad"
                            If dgv.Columns.Contains("cod_circuito") Then
                                .DisplayIndex = dgv.Columns("cod_circuito").DisplayIndex + 1
                            End If


                        Case "isos_x_circuito"
                            If dgv.Columns.Contains("cod_unidad") Then
                                .DisplayIndex = dgv.Columns("cod_unidad").DisplayIndex + 1
                            End If


                        Case "avance_wm"
                            If dgv.Columns.Contains("isos_x_circuito") Then
                                .DisplayIndex = dgv.Columns("isos_x_circuito").DisplayIndex + 1
                            End If


                        Case "total_pulgadas"
                            If dgv.Columns.Contains("avance_wm") Then
                                .DisplayIndex = dgv.Columns("avance_wm").DisplayIndex + 1
                            End If


                        Case "pulgadas_soldadas"
                            If dgv.Columns.Contains("total_pulgadas") Then
                                .DisplayIndex = dgv.Columns("total_pulgadas").DisplayIndex + 1
                            End If


                        Case "pulgadas_pdtes"
                            If dgv.Columns.Contains("pulgadas_soldadas") Then
                                .DisplayIndex = dgv.Columns("pulgadas_soldadas").DisplayIndex + 1
                            End If


                        Case "proporcion_soldado"
                            If dgv.Columns.Contains("pulgadas_pdtes") Then
                                .DisplayIndex = dgv.Columns("pulgadas_pdtes").DisplayIndex + 1
                            End If


                        Case "cod_prueba"
                            If dgv.Columns.Contains("proporcion_soldado") Then
                                .DisplayIndex = dgv.Columns("proporcion_soldado").DisplayIndex + 1
                            End If


                        Case "presion"
                            If dgv.Columns.Contains("cod_prueba") Then
                                .DisplayIndex = dgv.Columns("cod_prueba").DisplayIndex + 1
                            End If


                        Case "categoria"
                            If dgv.Columns.Contains("presion") Then
                                .DisplayIndex = dgv.Columns("presion").DisplayIndex + 1
                            End If


                        Case "tie_in_asociados"
                            If dgv.Columns.Contains("categoria") Then
                                .DisplayIndex = dgv.Columns("categoria").DisplayIndex + 1
                            End If


                        Case "Diseño"
                            If dgv.Columns.Contains("tie_in_asociados") Then
                                .DisplayIndex = dgv.Columns("tie_in_asociados").DisplayIndex + 1
                            End If


                        Case "Aprobado"
                            If dgv.Columns.Contains("Diseño") Then
                                .DisplayIndex = dgv.Columns("Diseño").DisplayIndex + 1
                            End If


                        ' The chain continues through Fin_mecanico before the dossier column: Fin
                        ' mecanico previsto follows Aprobado, and Fin_mecanico follows Fin
                        ' mecanico previsto.
                        Case "Fin mecanico previsto"
                            If dgv.Columns.Contains("Aprobado") Then
                                .DisplayIndex = dgv.Columns("Aprobado").DisplayIndex + 1
                            End If

                        ' Follows Fin_mecanico, whose own case comes later, so this uses
                        ' Fin_mecanico's position at the moment this column is visited.
                        Case "Entrega_cliente_Dosier"
                            If dgv.Columns.Contains("Fin_mecanico") Then
                                .DisplayIndex = dgv.Columns("Fin_mecanico").DisplayIndex + 1
                            End If


                        Case "Fin_mecanico"
                            If dgv.Columns.Contains("Fin mecanico previsto") Then
                                .DisplayIndex = dgv.Columns("Fin mecanico previsto").DisplayIndex + 1
                            End If


                        ' Vb_calidad follows the dossier column, so the tail of the chain runs Fin
                        ' mecanico previsto, Fin_mecanico, Entrega_cliente_Dosier, Vb_calidad,
                        ' then Autorizado.
                        Case "Vb_calidad"
                            If dgv.Columns.Contains("Entrega_cliente_Dosier") Then
                                .DisplayIndex = dgv.Columns("Entrega_cliente_Dosier").DisplayIndex + 1
                            End If


                        Case "Autorizado"
                            If dgv.Columns.Contains("Vb_calidad") Then
                                .DisplayIndex = dgv.Columns("Vb_calidad").DisplayIndex + 1
                            End If


                        Case "Endiscado"
                            If dgv.Columns.Contains("Autorizado") Then
                                .DisplayIndex = dgv.Columns("Autorizado").DisplayIndex + 1
                            End If


                        Case "Realizado"
                            If dgv.Columns.Contains("Endiscado") Then
                                .DisplayIndex = dgv.Columns("Endiscado").DisplayIndex + 1
                            End If


                        Case "Rearmado"
                            If dgv.Columns.Contains("Realizado") Then
                                .DisplayIndex = dgv.Columns("Realizado").DisplayIndex + 1
                            End If


                        Case "Desendiscado"
                            If dgv.Columns.Contains("Rearmado") Then
                                .DisplayIndex = dgv.Columns("Rearmado").DisplayIndex + 1
                            End If


                        ' The painting, tracing, metres and insulation columns continue the same
                        ' chain after Desendiscado.
                        Case "avance_pintura"
                            If dgv.Columns.Contains("Desendiscado") Then
                                .DisplayIndex = dgv.Columns("Desendiscado").DisplayIndex + 1
                            End If

                        Case "avance_traceado"
                            If dgv.Columns.Contains("avance_pintura") Then
                                .DisplayIndex = dgv.Columns("avance_pintura").DisplayIndex + 1
                            End If

                        Case "metros_totales"
                            If dgv.Columns.Contains("avance_traceado") Then
                                .DisplayIndex = dgv.Columns("avance_traceado").DisplayIndex + 1
                            End If

                        Case "metros_montados"
                            If dgv.Columns.Contains("metros_totales") Then
                                .DisplayIndex = dgv.Columns("metros_totales").DisplayIndex + 1
                            End If

                        Case "metros_pendientes"
                            If dgv.Columns.Contains("metros_montados") Then
                                .DisplayIndex = dgv.Columns("metros_montados").DisplayIndex + 1
                            End If

                        Case "avance_aislamiento"
                            If dgv.Columns.Contains("metros_pendientes") Then
                                .DisplayIndex = dgv.Columns("metros_pendientes").DisplayIndex + 1
                            End If


                        Case "Aceptado"
                            If dgv.Columns.Contains("avance_aislamiento") Then
                                .DisplayIndex = dgv.Columns("avance_aislamiento").DisplayIndex + 1
                            End If


                        ' notas, emitidas and corregidas close the chain in that order after
                        ' Aceptado.
                        Case "notas"
                            If dgv.Columns.Contains("Aceptado") Then
                                .DisplayIndex = dgv.Columns("Aceptado").DisplayIndex + 1
                            End If

                        Case "emitidas"
                            If dgv.Columns.Contains("notas") Then
                                .DisplayIndex = dgv.Columns("notas").DisplayIndex + 1
                            End If

                        Case "corregidas"
                            If dgv.Columns.Contains("emitidas") Then
                                .DisplayIndex = dgv.Columns("emitidas").DisplayIndex + 1
                            End If

                        ' responsable is hidden like the id columns. Any other header keeps its
                        ' bound position, width and visibility.
                        Case "responsable"
                            .Visible = False
                        Case Else

                    End Select

                End With
            Next

        Catch ex As Exception
            ' As in the other handlers, one failure ends the rest of the pass, and the columns
            ' already moved keep their new positions.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)

        End Try

    End Sub

    Public Sub dgv_DataBindingComplete_datos_especificacion(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)


        Dim dgv As New DataGridView
        dgv = sender
        dgv.ReadOnly = True

        Try

            ' Alternar colores de las filas
            For Each r As DataGridViewRow In dgv.Rows
                ' Same last-digit even-index stripe, using PaleGreen here.
                If "0,2,4,6,8".Contains(r.Index.ToString.Substring(r.Index.ToString.Length - 1, 1)) Then
                    r.DefaultCellStyle.BackColor = Color.PaleGreen
                Else
                    r.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next

            ' Acceder a las columnas y hacerlas de solo lectura
            For Each i As DataGridViewColumn In dgv.Columns
                Dim idxCol = dgv.Columns.IndexOf(i)
                dgv.Columns(idxCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                dgv.Columns(idxCol).ReadOnly = True

                Select Case dgv.Columns(idxCol).HeaderText
                    ' cod_ubicacion and tipo_union get a weight of 150, twice the default 75, so
                    ' in Fill mode each is twice as wide as any other column.
                    Case "cod_ubicacion"
                        dgv.Columns(idxCol).FillWeight = 150
                    Case "tipo_union"
                        dgv.Columns(idxCol).FillWeight = 150
                    Case Else
                        dgv.Columns(idxCol).FillWeight = 75

                End Select

            Next

        Catch ex As Exception
            ' An exception here leaves the columns after the failing one with their original
            ' alignment, read-only state and weight.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)

        End Try

    End Sub

End Class
