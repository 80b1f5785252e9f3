' Formats DataGridView grids once their data binding completes, with one public handler per kind
' of grid: material lists, cloned isometrics, price-list combinations and schedules. Each handler
' takes the grid passed as sender and paints its rows in alternating gray shades by the last digit
' of the row index. It then walks the columns and matches each header text against a fixed list to
' set relative width, display position, visibility, alignment, read-only state or freezing.
' Headers that are not listed are left as bound. The handlers share no state and need no call
' order, and any exception stops formatting and is reported in a message box.
Partial Public Class Funciones

    ''' <summary>
    ''' Lays out a material-list grid: hidden key columns sit at the ends, and isometric code,
    ''' client material code, description, quantity, unit, completeness and pending amount are shown
    ''' in that order. Headers from other views (id_lmat_gestion, id_mto_movimiento,
    ''' id_lmat_movimiento) are in the same switch, so one handler serves several material grids.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_control_materiales_mto(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As Windows.Forms.DataGridView = New Windows.Forms.DataGridView
        ' From here on dgv is the grid that raised the event, so every style change lands on that
        ' grid.
        dgv = sender

        'Dado el orden, recuerda que comienza en cero, para colocarle un color por defecto a las filas, haciéndolas alternadas.
        Try
            ''''''''''''''''''''''''''''''''''''''''''Colors
            For Each dgvr As DataGridViewRow In dgv.Rows
                ' Even-index rows are found by their last digit, which works for any length: row
                ' 14 ends in 4 and turns LightGray, while row 27 ends in 7 and turns WhiteSmoke.
                ' The commas never match a digit.
                Dim orden_par As String = "0,2,4,6,8" 'Caracteres que se revisarán. el último dígito del indice


                If orden_par.Contains(dgvr.Index.ToString.Substring(dgvr.Index.ToString.Length - 1, 1)) Then
                    ' Index 0 is even, so the first row is always the darker one.
                    dgvr.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    dgvr.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            '''''''''''''''''''''''''''''''''''''''''''Fin colors
            For Each dgvc As DataGridViewColumn In dgv.Columns
                ' col_pos is the column's place in the Columns collection, not its DisplayIndex;
                ' reordering below moves the column on screen only, so col_pos keeps pointing at
                ' this column.
                Dim col_pos As Integer = dgv.Columns.IndexOf(dgvc) 'Busco por el indices

                ' A header not listed in any Case keeps its bound width, position and visibility.
                Select Case dgv.Columns.Item(col_pos).HeaderText 'Ejecuto en caso de que sea el encabezado solicitado.
                    Case "id_mto_gestion"
                        ' FillWeight changes width only when columns size in Fill mode, and then
                        ' widths are shared in proportion among the visible columns.
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns(col_pos).DisplayIndex = 0
                        ' The key column stays bound while hidden, so its value can still be read
                        ' from the row.
                        dgv.Columns(col_pos).Visible = False
                    Case "cod_isometrico"
                        dgv.Columns.Item(col_pos).FillWeight = 200
                        dgv.Columns(col_pos).DisplayIndex = 1
                    Case "cod_material_cliente"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 2
                    Case "descripcion"
                        ' With all seven visible material columns present, the weights sum to 835,
                        ' so descripcion at 325 takes about 39% of the width and cantidad at 50
                        ' about 6%.
                        dgv.Columns.Item(col_pos).FillWeight = 325
                        dgv.Columns(col_pos).DisplayIndex = 3
                    Case "cantidad"
                        dgv.Columns.Item(col_pos).FillWeight = 50
                        dgv.Columns(col_pos).DisplayIndex = 4
                    Case "unidad"
                        dgv.Columns.Item(col_pos).FillWeight = 50
                        dgv.Columns(col_pos).DisplayIndex = 5
                    Case "is_completo"
                        dgv.Columns.Item(col_pos).FillWeight = 60
                        dgv.Columns(col_pos).DisplayIndex = 6
                    Case "pendiente"
                        dgv.Columns.Item(col_pos).FillWeight = 50
                        dgv.Columns(col_pos).DisplayIndex = 7
                    Case "hash_iso_material"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns(col_pos).DisplayIndex = 8
                        dgv.Columns(col_pos).Visible = False
                    Case "id_material"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns(col_pos).DisplayIndex = 9
                        dgv.Columns(col_pos).Visible = False
                    Case "id_lmat_gestion" 'En caso de la vista de visor de ortho
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        ' Takes display slot 0 like id_mto_gestion; per the inline note it belongs
                        ' to a different view, so the two are not expected on the same grid.
                        dgv.Columns(col_pos).DisplayIndex = 0
                        dgv.Columns(col_pos).Visible = False
                    Case "id_mto_movimiento" 'En caso del mto si
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        ' Shares slot 9 with id_material and id_lmat_movimiento, and all three are
                        ' hidden.
                        dgv.Columns(col_pos).DisplayIndex = 9
                        dgv.Columns(col_pos).Visible = False
                    Case "id_lmat_movimiento" 'En caso del mto no 
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns(col_pos).DisplayIndex = 9
                        dgv.Columns(col_pos).Visible = False
                End Select


            Next
        Catch ex As Exception
            ' Err is filled from the caught exception, so the box shows its number and text. The
            ' loop stops where it failed and the grid keeps whatever formatting was applied before
            ' that point.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Shows a cloned isometric for viewing only: the grid and every column are read-only, all
    ''' cells are centered, and twelve id columns are hidden while the rest keep their bound order
    ''' and width.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_clonar_isometrico(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As Windows.Forms.DataGridView = New Windows.Forms.DataGridView
        dgv = sender
        ' Set before the Try, so the grid is read-only even if the formatting below fails.
        dgv.ReadOnly = True
        'Dado el orden, recuerda que comienza en cero, para colocarle un color por defecto a las filas, haciéndolas alternadas.
        Try
            ''''''''''''''''''''''''''''''''''''''''''Colors
            For Each dgvr As DataGridViewRow In dgv.Rows
                Dim orden_par As String = "0,2,4,6,8" 'Caracteres que se revisarán. el último dígito del indice


                If orden_par.Contains(dgvr.Index.ToString.Substring(dgvr.Index.ToString.Length - 1, 1)) Then
                    dgvr.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    dgvr.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            '''''''''''''''''''''''''''''''''''''''''''Fin colors
            For Each dgvc As DataGridViewColumn In dgv.Columns
                Dim col_pos As Integer = dgv.Columns.IndexOf(dgvc) 'Busco por el indices
                ' Centering and locking are applied to every column before the header test, so
                ' hidden and visible columns alike get them.
                dgv.Columns.Item(col_pos).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter 'alineo por defecto
                dgv.Columns.Item(col_pos).ReadOnly = True

                Select Case dgv.Columns.Item(col_pos).HeaderText 'Ejecuto en caso de que sea el encabezado solicitado.
                    ' Any header in this list is hidden. No widths or positions are set here, so
                    ' the visible columns keep the grid's own sizing.
                    Case "id_diametro", "id_tipo_union", "id_ubicacion", "id_schedule", "id_rating", "id_material", "id_union_critica", "id_tipo_conexion_union", "id_n_pernos", "id_unidad_media", "id_especificacion", "id_preciario"
                        dgv.Columns.Item(col_pos).Visible = False
                End Select


            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Lays out the price-list combination grid: fourteen known columns get a width weight and a
    ''' left-to-right slot from 0 to 13, and the id_combinaciones_preciario key is hidden in the
    ''' last slot.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_datos_preciario(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As Windows.Forms.DataGridView = New Windows.Forms.DataGridView
        dgv = sender

        'Dado el orden, recuerda que comienza en cero, para colocarle un color por defecto a las filas, haciéndolas alternadas.
        Try
            ''''''''''''''''''''''''''''''''''''''''''Colors
            For Each dgvr As DataGridViewRow In dgv.Rows
                Dim orden_par As String = "0,2,4,6,8" 'Caracteres que se revisarán. el último dígito del indice


                If orden_par.Contains(dgvr.Index.ToString.Substring(dgvr.Index.ToString.Length - 1, 1)) Then
                    dgvr.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    dgvr.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            '''''''''''''''''''''''''''''''''''''''''''Fin colors
            For Each dgvc As DataGridViewColumn In dgv.Columns
                Dim col_pos As Integer = dgv.Columns.IndexOf(dgvc) 'Busco por el indices

                Select Case dgv.Columns.Item(col_pos).HeaderText 'Ejecuto en caso de que sea el encabezado solicitado.
                    Case "elem_combinables"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns(col_pos).DisplayIndex = 0
                    Case "combinaciones"
                        dgv.Columns.Item(col_pos).FillWeight = 125
                        dgv.Columns(col_pos).DisplayIndex = 1
                    Case "tipo_union"
                        dgv.Columns.Item(col_pos).FillWeight = 65
                        dgv.Columns(col_pos).DisplayIndex = 2
                    Case "ubicacion"
                        dgv.Columns.Item(col_pos).FillWeight = 65
                        dgv.Columns(col_pos).DisplayIndex = 3
                    Case "diametro"
                        ' diametro has the largest weight: the thirteen visible columns sum to
                        ' 1580, so it takes about 16% of the fill width against about 4% for
                        ' tipo_union.
                        dgv.Columns.Item(col_pos).FillWeight = 250
                        dgv.Columns(col_pos).DisplayIndex = 4
                    Case "schedule"
                        dgv.Columns.Item(col_pos).FillWeight = 200
                        dgv.Columns(col_pos).DisplayIndex = 5
                    Case "rating"
                        dgv.Columns.Item(col_pos).FillWeight = 125
                        dgv.Columns(col_pos).DisplayIndex = 6
                    Case "material"
                        dgv.Columns.Item(col_pos).FillWeight = 125
                        dgv.Columns(col_pos).DisplayIndex = 7
                    Case "tipo_pieza"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 8
                    Case "tipo_equipo"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 9
                    Case "tarea_tipo"
                        dgv.Columns.Item(col_pos).FillWeight = 150
                        dgv.Columns(col_pos).DisplayIndex = 10
                    Case "unidad_medida"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 11
                    Case "coeficiente"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 12
                    Case "id_combinaciones_preciario"
                        dgv.Columns.Item(col_pos).FillWeight = 100
                        dgv.Columns(col_pos).DisplayIndex = 13
                        dgv.Columns(col_pos).Visible = False
                End Select


            Next
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Formats a schedule grid. Rows are always striped, and unless the grid is named dgv_soportes,
    ''' six known summary columns get width weights; no column is moved or hidden.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_cronogramas(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As Windows.Forms.DataGridView = New Windows.Forms.DataGridView
            dgv = sender

            'Dado el orden, recuerda que comienza en cero, para colocarle un color por defecto a las filas, haciéndolas alternadas.
            Try
                ''''''''''''''''''''''''''''''''''''''''''Colors
                For Each dgvr As DataGridViewRow In dgv.Rows
                    Dim orden_par As String = "0,2,4,6,8" 'Caracteres que se revisarán. el último dígito del indice


                    If orden_par.Contains(dgvr.Index.ToString.Substring(dgvr.Index.ToString.Length - 1, 1)) Then
                        dgvr.DefaultCellStyle.BackColor = Color.LightGray
                    Else
                        dgvr.DefaultCellStyle.BackColor = Color.WhiteSmoke
                    End If
                Next
                '''''''''''''''''''''''''''''''''''''''''''Fin colors

            If (dgv.Name = "dgv_soportes") Then GoTo salir


            ' A grid named dgv_soportes jumps to salir before this loop, so it keeps its bound
            ' column widths and gets only the row striping.
            For Each dgvc As DataGridViewColumn In dgv.Columns
                Dim col_pos As Integer = dgv.Columns.IndexOf(dgvc) 'Busco por el indices

                Select Case dgv.Columns.Item(col_pos).HeaderText 'Ejecuto en caso de que sea el encabezado solicitado.
                    Case "cod_unidad"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                    Case "cod_zona_solvirel"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                    Case "cod_elevacion_solvirel"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                    Case "periodo"
                        ' periodo and total at 65 are the narrowest and isometricos_disponibles at
                        ' 150 the widest. With all six present the weights sum to 505, which gives
                        ' it about 30%.
                        dgv.Columns.Item(col_pos).FillWeight = 65
                    Case "total"
                        dgv.Columns.Item(col_pos).FillWeight = 65
                    Case "isometricos_disponibles"
                        dgv.Columns.Item(col_pos).FillWeight = 150
                End Select
            Next
' The label sits inside the Try, so the jump skips only the column loop and still leaves through
' the normal end of the block.
salir:
        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Schedule layout for grids whose columns differ. It sizes every column to its content and
    ''' freezes the three code columns so they stay in view while scrolling sideways.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_cronogramas_sinfin(ByVal sender As DataGridView, ByVal e As DataGridViewBindingCompleteEventArgs)
        'En este caso no agrupamos las columnas que son diferentes
        Dim dgv As Windows.Forms.DataGridView = New Windows.Forms.DataGridView
        dgv = sender
        ' AllCells sizes each column to fit its header and all of its cells. Because it is set
        ' before the Try, it applies even if the formatting below fails.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        'Dado el orden, recuerda que comienza en cero, para colocarle un color por defecto a las filas, haciéndolas alternadas.
        Try
            ''''''''''''''''''''''''''''''''''''''''''Colors
            For Each dgvr As DataGridViewRow In dgv.Rows
                Dim orden_par As String = "0,2,4,6,8" 'Caracteres que se revisarán. el último dígito del indice


                If orden_par.Contains(dgvr.Index.ToString.Substring(dgvr.Index.ToString.Length - 1, 1)) Then
                    dgvr.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    dgvr.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next
            '''''''''''''''''''''''''''''''''''''''''''Fin colors

            If (dgv.Name = "dgv_soportes") Then GoTo salir


            ' As in the plain schedule handler, dgv_soportes skips this loop and keeps only the
            ' striping.
            For Each dgvc As DataGridViewColumn In dgv.Columns
                Dim col_pos As Integer = dgv.Columns.IndexOf(dgvc) 'Busco por el indices

                Select Case dgv.Columns.Item(col_pos).HeaderText 'Ejecuto en caso de que sea el encabezado solicitado.
                    Case "cod_unidad"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        ' Freezing a column also freezes every column shown to its left, so the
                        ' three code columns stay fixed as a block together with whatever precedes
                        ' them in display order.
                        dgv.Columns.Item(col_pos).Frozen = True
                    Case "cod_zona_solvirel"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns.Item(col_pos).Frozen = True
                    Case "cod_elevacion_solvirel"
                        dgv.Columns.Item(col_pos).FillWeight = 75
                        dgv.Columns.Item(col_pos).Frozen = True
                    Case "periodo"
                        dgv.Columns.Item(col_pos).FillWeight = 65
                    Case "total"
                        dgv.Columns.Item(col_pos).FillWeight = 65
                    Case "isometricos_disponibles"
                        dgv.Columns.Item(col_pos).FillWeight = 150
                End Select
            Next
' Reached either after the loop or from the dgv_soportes jump, then falls through to End Try.
salir:
        Catch ex As Exception
            ' A failure leaves the columns that were already frozen or weighted as they are, and
            ' the rest stay as bound.
            MsgBox("Error numero: " & Err.Number & " " & Err.Description)
        End Try
    End Sub
End Class
