' Attaches formatting handlers to DataGridView controls, chosen by an integer code, and defines
' four of those handlers. formato_dtg hides id columns at once and after every rebinding, then
' adds one or more DataBindingComplete handlers for the given code, so the styling is applied
' again each time the grid's data is bound. Handlers on the same event run in the order they were
' added. In case 3 the alternating row colours are therefore set before
' dgv_DataBindingComplete_valor_100 paints annulled rows red over them. Each handler catches its
' own exceptions and shows them in a message box, so a failure stops only the rest of that
' handler.
Imports System.Deployment.Application
Imports System.ComponentModel

Imports System.Security.Cryptography
Imports System.Net.Mail
Imports MySqlConnector
Imports <xmlns:ns="Excel.xhtml">

Partial Public Class Funciones

    ''' <summary>
    ''' Each call adds handlers without removing earlier ones. Calling it twice on the same grid
    ''' makes every handler run twice per binding.
    ''' </summary>
    Sub formato_dtg(ByVal id_ As Integer, ByVal dtg As Windows.Forms.DataGridView)
        If dtg Is Nothing = False Then
            PorcentajeEndGridEstilo.OcultarColumnasId(dtg)
            ' Column hiding is repeated after each binding because rebinding can regenerate the
            ' columns. TryCast yields Nothing when the sender is not a DataGridView.
            AddHandler dtg.DataBindingComplete, Sub(s As Object, e As DataGridViewBindingCompleteEventArgs) PorcentajeEndGridEstilo.OcultarColumnasId(TryCast(s, DataGridView))
        End If
        ' Any code without a case, such as 0, a negative value or anything above 43, falls to the
        ' empty Case Else and gets only the id-column hiding above.
        Select Case id_
            Case 1
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas

            Case 2
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_end_remesas_informes

            Case 3
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_valor_100

            Case 4
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna_y_ancho_col_texto_resumen_tnp

            Case 5
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna_casar_ot_horas
                ' Code 5 is the only case that also reacts to double-clicks, in addition to
                ' formatting on binding.
                AddHandler dtg.CellDoubleClick, AddressOf dgv_replicar_ot_en_formularios_abiertos


            Case 6
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna_revisar_partes_cliente

            Case 7
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna_documentacion_ot

            Case 8
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ocultar_columna_desglose_ejecutado_ot

            Case 9
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_solo_alternar_color_filas

            Case 10
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_lineas_certificacion

            Case 11
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_descarga_excel_cliente

            Case 12
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_certif_no_vinculadas_con_ot

            Case 13
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_resumen_asunto_contrato_estado

            Case 14
                AddHandler dtg.DataBindingComplete, AddressOf Dgv_DataBindingComplete_resumenes_control_economico

            Case 15
                AddHandler dtg.DataBindingComplete, AddressOf Dgv_DataBindingComplete_preciario_formulario_tnp

            Case 16
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_resumen_asunto_contrato_totalizado

            Case 17
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_avances_uniones

            Case 18
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_uniones

            Case 19
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_uniones_en_gestion_uniones

            Case 20
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_isometricos_en_gestion_isometricos

            Case 21
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_historico_revisiones_isometricos

            Case 22
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_trasmital_isometricos

            Case 23
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_desglose_mto

            Case 24
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_desglose_lmat

            Case 25
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_trasmital_mto


            Case 26
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_trasmital_mto_gestion


            Case 27
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_control_materiales_mto

            Case 28
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_avances_produccion_uniones

            Case 29
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_resumen_avances_produccion_equipos

            Case 30
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_check_list_bridas

            Case 31
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_ensayos_liberados

            Case 32
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_desglose_ensayos_liberados

            Case 33
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_especificacion

            Case 34
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_uniones_incompletas

            Case 35
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_listado_faltas

            Case 36
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_circuitos

            Case 37
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_desglose_isometricos_configuracion_uniones

            Case 38
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_clonar_isometrico

            Case 39
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_certificacion2
                ' Code 39 also handles the end of a cell edit, so user edits in that grid get
                ' processed as well as the bound data.
                AddHandler dtg.CellEndEdit, AddressOf dgv_certificacion2_CellEndEdit

            Case 40
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_datos_preciario

            Case 41
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_cronogramas

            Case 42
                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_cronogramas_liberados

            Case 43

                AddHandler dtg.DataBindingComplete, AddressOf dgv_DataBindingComplete_cronogramas_sinfin

            Case Else

        End Select
    End Sub


    ''' <summary>
    ''' The sender is typed as DataGridView rather than Object. Visual Basic's relaxed delegate
    ''' conversion still lets AddressOf bind it to DataBindingComplete.
    ''' </summary>
    Sub dgv_DataBindingComplete_solo_alternar_color_filas(sender As DataGridView, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        Dim dgv As New System.Windows.Forms.DataGridView
        dgv = sender

        Try
            With dgv
                .CellBorderStyle = DataGridViewCellBorderStyle.Raised
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                For Each row As DataGridViewRow In dgv.Rows
                    ' Parity is read from the last digit of the row index. Index 12 ends in "2"
                    ' and is shaded LightGray, while index 13 ends in "3" and gets WhiteSmoke, so
                    ' even rows are grey and odd rows are lighter.
                    If "0,2,4,6,8".Contains(row.Index.ToString.Substring(row.Index.ToString.Length - 1, 1)) Then
                        row.DefaultCellStyle.BackColor = Color.LightGray
                    Else
                        row.DefaultCellStyle.BackColor = Color.WhiteSmoke
                    End If
                Next

                For Each column As DataGridViewColumn In dgv.Columns
                    ' The header must match "TOTAL_HORAS" exactly and case-sensitively. That
                    ' column gets a bold 10-point font in the grid's default font family.
                    If column.HeaderText.ToString = "TOTAL_HORAS" Then
                        column.DefaultCellStyle.Font = New Font(dgv.DefaultCellStyle.Font.FontFamily, 10, FontStyle.Bold)
                    End If
                Next
            End With

        Catch ex As Exception
            ' Err.Number and Err.Description are filled from the caught exception. The error is
            ' not rethrown, so the binding carries on with whatever formatting was done before the
            ' failure.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Columns are hidden by exact header text. "id_unidad_equipo" and "f_anular" stay in the data
    ''' and can still be read by other handlers, as valor_100 does with f_anular.
    ''' </summary>
    Sub dgv_DataBindingComplete_ocultar_columna(sender As DataGridView, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        Dim dgv As New System.Windows.Forms.DataGridView
        dgv = sender

        Try
            For Each column As DataGridViewColumn In dgv.Columns
                If column.HeaderText.ToString = "id_unidad_equipo" Or column.HeaderText.ToString = "f_anular" Then
                    column.Visible = False
                End If
            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Colours percentage-like cells and then marks annulled rows. It is used together with the
    ''' alternating-colour handler in case 3.
    ''' </summary>
    Sub dgv_DataBindingComplete_valor_100(sender As DataGridView, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        Dim dgv As New System.Windows.Forms.DataGridView
        dgv = sender

        Try

            For Each row As DataGridViewRow In dgv.Rows
                ' The loop starts at index 1, so the first column is never coloured whatever it
                ' holds.
                For i As Integer = 1 To dgv.ColumnCount - 1
                    ' DBNull cells are skipped. A new row's cells hold Nothing, for which CStr
                    ' gives an empty string that matches neither test.
                    If IsDBNull(row.Cells(i).Value) = False Then
                        ' The test compares the text CStr produces, which depends on the value's
                        ' type and the current culture's decimal separator. Only values whose text
                        ' is exactly "100,00" or "0,00" are coloured.
                        If CStr(row.Cells(i).Value) = "100,00" Then

                            row.Cells(i).Style.BackColor = Color.OliveDrab
                        ElseIf CStr(row.Cells(i).Value) = "0,00" Then
                            row.Cells(i).Style.BackColor = Color.LightYellow
                        End If
                    End If
                Next
            Next

            ' This second pass runs after the cell colouring. A cell's own Style.BackColor takes
            ' precedence over the row default, so cells already marked green or yellow keep their
            ' colour inside a red row.
            For Each row As DataGridViewRow In dgv.Rows
                ' AndAlso skips the new row before its cell is read. If the grid has no column
                ' named "f_anular", the lookup throws and the catch below reports it.
                If row.IsNewRow = False AndAlso IsDBNull(row.Cells("f_anular").Value) = False Then
                    ' A non-null f_anular marks the row red. Because this handler is added after
                    ' the alternating-colour one, red replaces the grey or white shade.
                    row.DefaultCellStyle.BackColor = Color.Red
                End If

            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Makes every column read-only, weights column widths by header text and hides the id columns.
    ''' </summary>
    Sub dgv_DataBindingComplete_ocultar_columna_y_ancho_col_texto_resumen_tnp(sender As DataGridView, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        Dim dgv As New System.Windows.Forms.DataGridView
        dgv = sender

        Try
            For Each column As DataGridViewColumn In dgv.Columns
                ' i is this column's own index, so the ReadOnly setting below applies to the same
                ' column being looped over.
                Dim i As Integer = dgv.Columns.IndexOf(column)
                ' Weights are reset to 100 on every binding before the overrides below. FillWeight
                ' only affects width when the grid's AutoSizeColumnsMode is Fill; then
                ' "descripcion" at 400 gets four times the share of a default column, and "Hr" at
                ' 75 gets three quarters.
                column.FillWeight = 100
                dgv.Columns(i).ReadOnly = True

                Select Case column.HeaderText
                    Case Is = "descripcion", "observaciones"
                        column.FillWeight = 400
                    Case Is = "Hr", "Hcl_S", "Hcl_N"
                        column.FillWeight = 75
                End Select

                ' These key columns are hidden by exact header text but kept in the data source.
                If column.HeaderText.ToString = "id_tnp" Or column.HeaderText.ToString = "id_ot" Or column.HeaderText.ToString = "id_asunto" Or column.HeaderText.ToString = "indice" Then
                    column.Visible = False
                End If
            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub


End Class
