' These are helper routines for grid-based work screens. One recalculates a certification row when
' its manual units or percentage cell is edited, and another bands, locks and hides columns once a
' grid finishes binding. Another copies a clicked OT code into the form's text boxes.
' datos_genericos_elemento_general loads a metadata row into a Hashtable through
' crear_hashtable_desde_dt, and datos_elemento_seleccionado reads that Hashtable's keys to choose
' the table and field names for each kind of query. Several lookups open a Conexion, read a
' MySqlConnector reader and close both. desbloqueo_estado cleans comma-separated id lists with
' NormalizarListaIdsInSql before placing them in IN clauses.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Windows.Forms


Partial Public Class Funciones


    ''' <summary>
    ''' Runs after an edit in UD_Manual or Porc_Manual. It rewrites the edited cell as a 2-decimal
    ''' number, then recomputes UD_a, Porc_a and importe_a_certificar from the row. The function has
    ''' no As clause and no Return, so callers get Nothing. Example: UD=10, UD_Manual empty,
    ''' precio_unitario=5, Porc_Manual=20 gives UD_a 10, Porc_a 20 and importe 10*5*20/100 = 10.
    ''' </summary>
    Public Function formulacion_manual_certificacion(dtg As DataGridView, row_index As Integer, col_index As Integer)
        Try
            Select Case dtg.Columns(col_index).Name

                Case "UD_Manual", "Porc_Manual"

                    ' Dots become commas because the parse below uses the current culture, which
                    ' is assumed to take a comma as the decimal separator.
                    Dim valor As String = Convert.ToString(dtg.Rows(row_index).Cells(col_index).Value).Replace(".", ",")

                    Dim cleanNumber As Decimal
                    cleanNumber = New Decimal
                    Dim isNumeric As Boolean

                    isNumeric = Decimal.TryParse(CStr(valor), cleanNumber)

                    ' A valid number is highlighted and written back rounded to 2 places. Invalid
                    ' text is left as typed, and the cell gets its normal row banding back.
                    If isNumeric = True Then

                        dtg.Rows(row_index).Cells(col_index).Style.BackColor = Color.LightYellow
                        dtg.Rows(row_index).Cells(col_index).Value = Math.Round(cleanNumber, 2)

                    Else

                        ' Even rows are LightGray and odd rows WhiteSmoke, the same banding the
                        ' DataBindingComplete handler gives whole rows.
                        If dtg.Rows(row_index).Index Mod 2 = 0 Then
                            dtg.Rows(row_index).Cells(col_index).Style.BackColor = Color.LightGray
                        Else
                            dtg.Rows(row_index).Cells(col_index).Style.BackColor = Color.WhiteSmoke
                        End If

                    End If

                    With dtg.Rows(row_index)
                        'Cargamos datos a variables
                        Dim UD_Manual As Decimal = Math.Round(0, 2)
                        Dim Porc_Manual As Decimal = Math.Round(0, 2)
                        Dim UD As Decimal = Math.Round(0, 2)
                        Dim UD_c As Decimal = Math.Round(0, 2)
                        Dim precio_unitario As Decimal = Math.Round(0, 2)
                        Dim Porc_Avance As Decimal = Math.Round(0, 2)
                        Dim Porc_c As Decimal = Math.Round(0, 2)

                        'Convertimos los datos
                        If Not IsDBNull(.Cells("UD_Manual").Value) AndAlso .Cells("UD_Manual").Value IsNot Nothing Then
                            ' The TryParse result is ignored; a failed parse also leaves 0 in the
                            ' variable.
                            Decimal.TryParse(.Cells("UD_Manual").Value.ToString(), UD_Manual)
                        End If

                        If Not IsDBNull(.Cells("Porc_Manual").Value) AndAlso .Cells("Porc_Manual").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("Porc_Manual").Value.ToString(), Porc_Manual)
                        End If

                        If Not IsDBNull(.Cells("UD_c").Value) AndAlso .Cells("UD_c").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("UD_c").Value.ToString(), UD_c)
                        End If

                        If Not IsDBNull(.Cells("UD").Value) AndAlso .Cells("UD").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("UD").Value.ToString(), UD)
                        End If

                        If Not IsDBNull(.Cells("precio_unitario").Value) AndAlso .Cells("precio_unitario").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("precio_unitario").Value.ToString(), precio_unitario)
                        End If

                        If Not IsDBNull(.Cells("Porc_Avance").Value) AndAlso .Cells("Porc_Avance").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("Porc_Avance").Value.ToString(), Porc_Avance)
                        End If

                        If Not IsDBNull(.Cells("Porc_c").Value) AndAlso .Cells("Porc_c").Value IsNot Nothing Then
                            Decimal.TryParse(.Cells("Porc_c").Value.ToString(), Porc_c)
                        End If

                        'Calculos
                        Select Case dtg.Columns(col_index).Name

                            Case "Porc_Manual"

                                ' A zero UD_Manual means no manual units are set, so the planned
                                ' UD is used as the base instead.
                                If UD_Manual = Decimal.Zero Then
                                    ' The rounded decimal is turned into text and parsed back into
                                    ' cleanNumber, which in effect copies it.
                                    Decimal.TryParse(Math.Round(UD, 2), cleanNumber)
                                Else
                                    Decimal.TryParse(Math.Round(UD_Manual, 2), cleanNumber)
                                End If

                                Dim base As Decimal = Math.Round(cleanNumber, 2)

                                ' The percentage falls back to Porc_Avance whenever Porc_Manual is
                                ' zero, so typing 0 as a manual percentage gives the planned
                                ' progress back.
                                If Porc_Manual = Decimal.Zero Then
                                    Decimal.TryParse(Math.Round(Porc_Avance, 2), cleanNumber)
                                Else
                                    Decimal.TryParse(Math.Round(Porc_Manual, 2), cleanNumber)
                                End If
                                Dim porc As Decimal = Math.Round(cleanNumber, 2)

                                'importe certificar
                                Decimal.TryParse((base * precio_unitario * porc) / 100, cleanNumber)
                                Dim importe_certificar As Decimal = Math.Round(cleanNumber, 2)

                                'Cargamos datos
                                .Cells("UD_a").Value = base
                                .Cells("Porc_a").Value = porc
                                .Cells("importe_a_certificar").Value = importe_certificar

                            ' The formulas match the Porc_Manual branch. The only differences are
                            ' that UD is rounded after parsing rather than before, and the order
                            ' the three result cells are written in.
                            Case "UD_Manual"

                                If UD_Manual = Decimal.Zero Then
                                    Decimal.TryParse(UD, cleanNumber)
                                Else
                                    Decimal.TryParse(UD_Manual, cleanNumber)
                                End If

                                Dim base As Decimal = Math.Round(cleanNumber, 2)

                                If Porc_Manual = Decimal.Zero Then
                                    Decimal.TryParse(Math.Round(Porc_Avance, 2), cleanNumber)
                                Else
                                    Decimal.TryParse(Math.Round(Porc_Manual, 2), cleanNumber)
                                End If
                                Dim porc As Decimal = Math.Round(cleanNumber, 2)

                                'importe certificar
                                Decimal.TryParse((base * precio_unitario * porc) / 100, cleanNumber)
                                Dim importe_certificar As Decimal = Math.Round(cleanNumber, 2)

                                'Cargamos datos
                                .Cells("Porc_a").Value = porc
                                .Cells("UD_a").Value = base
                                .Cells("importe_a_certificar").Value = importe_certificar

                        End Select

                    End With

                ' Edits in any other column do nothing.
                Case Else



            End Select

        Catch ex As Exception
            ' Any exception, including a missing column name, ends in this message box and not in
            ' an exception to the caller.
            MsgBox("Error al aplicar formato N2: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Handler for when a grid finishes binding. It makes the whole grid read-only, bands the rows,
    ''' centres every column and hides the id columns of the union configuration view.
    ''' </summary>
    Public Sub dgv_DataBindingComplete_desglose_isometricos_configuracion_uniones(sender As DataGridView, e As DataGridViewBindingCompleteEventArgs)
        Dim fila As System.Windows.Forms.DataGridViewRow
        Dim columna As System.Windows.Forms.DataGridViewColumn
        Dim dtg As New DataGridView

        dtg = sender

        'Bloqueamos la tabla
        dtg.ReadOnly = True

        Try
            For Each fila In dtg.Rows
                Dim valores As String = "0,2,4,6,8"

                'comprobar si la linea el par o impar
                If valores.Contains(fila.Index.ToString.Substring(fila.Index.ToString.Length - 1, 1)) Then
                    fila.DefaultCellStyle.BackColor = Color.LightGray
                Else
                    fila.DefaultCellStyle.BackColor = Color.WhiteSmoke
                End If
            Next fila

            For Each columna In dtg.Columns

                'Alineamos los datos a la derecha
                Dim c As Integer = dtg.Columns.IndexOf(columna)
                ' Every column is centred and also made read-only, on top of the grid-level
                ' ReadOnly set above.
                dtg.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                dtg.Columns(c).ReadOnly = True

                'establecer la nombre de la cabecera
                Select Case dtg.Columns(c).HeaderText
                    ' Columns are matched on HeaderText, not Name, so this has to run before any
                    ' header is renamed, or the id columns stay visible.
                    Case "id_union"
                        dtg.Columns(c).Visible = False
                    Case "id_rating1"
                        dtg.Columns(c).Visible = False
                    Case "id_rating2"
                        dtg.Columns(c).Visible = False
                    Case "id_diametro1"
                        dtg.Columns(c).Visible = False
                    Case "id_diametro2"
                        dtg.Columns(c).Visible = False
                    Case "id_elemento1"
                        dtg.Columns(c).Visible = False
                    Case "id_elemento2"
                        dtg.Columns(c).Visible = False

                End Select

            Next

        Catch ex As Exception
            MsgBox("Error numero: " & Err.Number & Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Reads cod_ot from the clicked row and passes it to copiar_ot_en_textbox along with the form
    ''' that contains the grid. e.RowIndex must be a data row, because a header index of -1 does not
    ''' exist in Rows.
    ''' </summary>
    Public Sub dgv_replicar_ot_en_formularios_abiertos(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim dtg As New DataGridView
        Dim valor_seleccionado As String

        dtg = sender

        valor_seleccionado = dtg.Rows(e.RowIndex).Cells("cod_ot").Value

        Dim frm As New Form

        'mandamos el nuevo valor a los textbox
        frm = dtg.FindForm
        copiar_ot_en_textbox(frm, valor_seleccionado)

    End Sub


    ''' <summary>
    ''' Loads the metadata row for one generic element and returns it as a column-name to value map.
    ''' datos_elemento_seleccionado reads its keys.
    ''' </summary>
    Public Function datos_genericos_elemento_general(id_elemento_general As Integer) As Hashtable
        Dim dt As New DataTable
        dt = Consulta_datatable("SELECT * FROM gstpr_wm_elementos_generales WHERE id_elemento_general = " & id_elemento_general)

        Dim hsh As New Hashtable

        hsh = crear_hashtable_desde_dt(dt)

        Return hsh
    End Function

    Function crear_hashtable_desde_dt(dt As DataTable) As Hashtable
        Dim hsh As New Hashtable

        ' Each column name becomes a key. Hashtable.Add throws on a duplicate key, so the table
        ' must hold at most one row; an empty table gives an empty Hashtable.
        For Each colum As DataColumn In dt.Columns
            For Each fila In dt.Rows
                hsh.Add(colum.ColumnName, fila(colum.ColumnName))
            Next

        Next

        Return hsh

    End Function


    ''' <summary>
    ''' hsh must contain every key read below; a missing key returns Nothing, and ToString then
    ''' throws. accion picks the query: 0 for the general row, 1 for characteristic values, 2 for
    ''' states, 3 for a code and name list, 4 and 5 for characteristics by type, and 6 for the first
    ''' repetition. Any other value returns an empty DataTable.
    ''' </summary>
    Function datos_elemento_seleccionado(hsh As Hashtable, accion As Integer, id_seleccionado As Integer) As DataTable

        Dim dt As New DataTable

        Dim tabla_elemento_general As String = ""
        Dim campo_id As String = ""
        Dim campo_cod As String = ""
        Dim tabla_estados As String = ""
        Dim campo_id_estados As String = ""
        Dim tabla_caracteristicas As String = ""
        Dim campo_filtro As String = ""

        tabla_elemento_general = hsh.Item("tabla_elemento_general").ToString
        campo_id = hsh.Item("campo_id").ToString
        campo_cod = hsh.Item("campo_cod").ToString
        tabla_estados = hsh.Item("tabla_estados").ToString
        campo_id_estados = hsh.Item("campo_id_estados").ToString
        tabla_caracteristicas = hsh.Item("tabla_caracteristicas").ToString
        campo_filtro = hsh.Item("campo_filtro").ToString

        ' Only the part before the first "&" is kept; for example "id_obra&id_zona" becomes
        ' "id_obra".
        If campo_filtro.Contains("&") Then
            campo_filtro = hsh.Item("campo_filtro").ToString.Split("&")(0)
        End If

        Select Case accion

            Case 0 'Cargamos los datos del de la tabla general

                dt = Consulta_datatable("SELECT * FROM " & tabla_elemento_general & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id_seleccionado & ";")

            Case 1 'Cargamos valores para que no salgan vacios los valores de las caracteristicas

                dt = Consulta_datatable("SELECT id_caracteristica, id_valor, valor FROM " & tabla_caracteristicas & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id_seleccionado & ";")

            Case 2 'Cargamos datos del estado

                dt = Consulta_datatable("SELECT * FROM " & tabla_estados & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id_seleccionado & ";")

            Case 3 'Cargar el codigo de la tabla seleccionada

                ' Action 3 filters on campo_filtro rather than campo_id and aliases the columns to
                ' codigo and nombre for list binding.
                dt = Consulta_datatable("SELECT " & campo_id & " as codigo, " & campo_cod & " as nombre FROM " & tabla_elemento_general & " WHERE f_eliminar IS NULL AND " & campo_filtro & " = " & id_seleccionado & ";")

            Case 4 'Cargamos caracteristicas generales

                dt = Consulta_datatable("SELECT * FROM gstpr_wm_caracteristicas WHERE id_elemento_general = " & hsh.Item("id_elemento_general").ToString & " AND id_tipo_caracteristica IN (1,3,4,6) ORDER BY orden;")

            Case 5 'Cargamos formulacion

                dt = Consulta_datatable("SELECT * FROM gstpr_wm_caracteristicas WHERE id_elemento_general = " & hsh.Item("id_elemento_general").ToString & " AND id_tipo_caracteristica IN (2) ORDER BY orden;")

            Case 6 'Cargamos el tipo de repeticion

                ' The earliest repetition by fecha is returned, limited to one row, joined to its
                ' repetition code texts.
                dt = Consulta_datatable("SELECT r.id_repeticion, r.fecha, r.id_union, r.cod_repeticion as id_cod_repeticion, r.cod_repeticion_siguiente as id_codigo_repeticion_siguiente, c.cod_repeticion, 
c.cod_repeticion_siguiente FROM gstpr_iso_repeticion_ensayos as r LEFT JOIN gstpr_iso_codigo_repeticion as c ON c.id_cod_repeticion=r.cod_repeticion WHERE " & campo_id & " = " & id_seleccionado & " ORDER BY r.fecha LIMIT 1;")

        End Select

        Return dt

    End Function


    ''' <summary>
    ''' Builds a GroupBox that fills its parent, with the given name, caption and Tag.
    ''' </summary>
    Function crear_groupbox_generico(nombre As String, txt As String, tag As String) As GroupBox
        Dim gpx As New GroupBox

        gpx.Name = nombre
        gpx.Text = txt
        gpx.Tag = tag
        gpx.Dock = DockStyle.Fill
        gpx.FlatStyle = FlatStyle.System

        Return gpx

    End Function


    ''' <summary>
    ''' Runs sql and returns the distinct values of the column campo, in the order they first
    ''' appear.
    ''' </summary>
    Function consulta_lista_string_campo_definido(sql As String, campo As String) As List(Of String)
        Dim lista_ As New List(Of String)
        Dim o_sql As New Conexion(Nothing)

        Dim valor As String

        ' The connection is opened only when it is not already open.
        If o_sql.IsOpen = False Then
            o_sql.AbrirConexion(True)
        End If

        Dim dt_con As MySqlConnector.MySqlDataReader = o_sql.Consulta(sql)


        'añadimos los valores a la lista
        Try
            While dt_con.Read
                valor = ""
                valor = dt_con.Item(campo)
                If Not lista_.Contains(valor) Then
                    lista_.Add(valor)
                End If
            End While
        Finally
            ' Finally closes the reader and the connection even when reading a value throws.
            dt_con.Close()
            o_sql.CerrarConexion()
        End Try

        Return lista_

    End Function


    ''' <summary>
    ''' Returns the id_estado column from the last matching non-deleted row. With no rows or on an
    ''' error it returns -1. There is no As clause, so the result is an Object.
    ''' </summary>
    Function existe_estado(tabla As String, id_estado As String, campo_cod As String, id_ As Integer)
        Dim id As Integer = -1
        Dim dt_err As MySqlConnector.MySqlDataReader
        Dim consulta As String
        Dim o_sql As New Conexion(Nothing)


        If o_sql.IsOpen = False Then
            o_sql.AbrirConexion(True)
        End If

        Try

            consulta = "SELECT " & id_estado & " FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_cod & " = " & id_

            dt_err = o_sql.Consulta(consulta)

            If Not dt_err.HasRows Then
                dt_err.Close()
                o_sql.CerrarConexion()
                ' Exit Try skips the read loop and leaves id at -1. The reader and connection are
                ' already closed at that point.
                Exit Try
            End If

            While dt_err.Read

                id = dt_err.Item(id_estado)

            End While

            dt_err.Close()
            o_sql.CerrarConexion()


        Catch ex As Exception
            o_sql.CerrarConexion()
            MsgBox("Error numero: " & Err.Number & Err.Description)
        End Try

        Return id

    End Function


    ''' <summary>
    ''' Keeps only the comma-separated parts that parse as invariant integers and rejoins them
    ''' without spaces; for example, " 3, x, 7,," gives "3,7". Null, blank or wholly invalid input
    ''' gives "-1", so an IN clause built from the result is never empty.
    ''' </summary>
    Private Shared Function NormalizarListaIdsInSql(raw As String) As String
        Dim s = If(raw, "").Trim()
        If s.Length = 0 Then Return "-1"
        Dim partes As New List(Of String)
        For Each p In s.Split(","c)
            Dim t = p.Trim()
            Dim n As Integer
            If t.Length > 0 AndAlso Integer.TryParse(t, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then
                partes.Add(n.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If partes.Count = 0 Then Return "-1"
        Return String.Join(",", partes)
    End Function

    ''' <summary>
    ''' Returns the ids from id_uniones whose current active, test and fabrication states all lie
    ''' outside the blocking lists set on state id_ of tabla. A null or blank input list gives an
    ''' empty result.
    ''' </summary>
    Function desbloqueo_estado(tabla As String, id_ As Integer, id_uniones As List(Of String)) As List(Of String)

        Dim campo_id As String

        '*** primera parte***
        Dim lista_id_uniones As New List(Of String)

        If id_uniones Is Nothing OrElse id_uniones.Count = 0 Then
            Return lista_id_uniones
        End If

        ' Blank entries are dropped here. Non-numeric ones are dropped later, when limpio is
        ' normalised for the IN clause.
        Dim limpio = String.Join(",", id_uniones.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))

        If String.IsNullOrWhiteSpace(limpio) Then
            Return lista_id_uniones
        End If

        Dim dt As New DataTable
        Dim bloqueo_estados_activos As String
        Dim bloqueo_estados_ensayos As String
        Dim bloqueo_estados_fabricacion As String

        ' tabla must be one of these three names, since only they give campo_id a value for the
        ' WHERE below.
        Select Case tabla

            Case "gstpr_wm_estados_activos"
                campo_id = "id_estado_activo"

            Case "gstpr_wm_estados_ensayos"
                campo_id = "id_estado_ensayo"

            Case "gstpr_wm_estados_fabricacion"
                campo_id = "id_estado_fabricacion"

        End Select

        bloqueo_estados_activos = ""
        bloqueo_estados_ensayos = ""
        bloqueo_estados_fabricacion = ""


        Dim dt_estados As DataTable = Consulta_datatable("SELECT bloqueo_estados_activos, bloqueo_estados_ensayos, bloqueo_estados_fabricacion FROM " &
                                                         tabla & " WHERE " & campo_id & " = " & id_)
        ' If several rows match, the last one's lists win. If none match, the lists stay empty and
        ' normalise to "-1".
        For Each fila_est In dt_estados.Rows
            bloqueo_estados_activos = Convert.ToString(fila_est.Item("bloqueo_estados_activos"), Globalization.CultureInfo.InvariantCulture)
            bloqueo_estados_ensayos = Convert.ToString(fila_est.Item("bloqueo_estados_ensayos"), Globalization.CultureInfo.InvariantCulture)
            bloqueo_estados_fabricacion = Convert.ToString(fila_est.Item("bloqueo_estados_fabricacion"), Globalization.CultureInfo.InvariantCulture)
        Next

        bloqueo_estados_activos = NormalizarListaIdsInSql(bloqueo_estados_activos)
        bloqueo_estados_ensayos = NormalizarListaIdsInSql(bloqueo_estados_ensayos)
        bloqueo_estados_fabricacion = NormalizarListaIdsInSql(bloqueo_estados_fabricacion)

        ' A flag is 0 when the union's state is in the matching blocking list and 1 otherwise.
        ' Example: blocking list "2,5" and id_estado_activo 5 give liberado1 = 0.
        dt = Consulta_datatable("SELECT id_union, IF(id_estado_activo IN (" & bloqueo_estados_activos & "), 0, 1) as liberado1
, IF(id_estado_ensayo IN (" & bloqueo_estados_ensayos & "), 0, 1) as liberado2
, IF(id_estado_fabricacion IN (" & bloqueo_estados_fabricacion & "), 0, 1) as liberado3
FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union IN (" & NormalizarListaIdsInSql(limpio) & ")")

        For Each dr In dt.Rows

            ' A union is released only when all three flags are 1; unions with no non-deleted
            ' state row never appear in the result.
            If dr.Item("liberado1") = 1 And dr.Item("liberado2") = 1 And dr.Item("liberado3") = 1 Then
                lista_id_uniones.Add(dr.Item("id_union"))
            End If

        Next

        Return lista_id_uniones

    End Function


    ''' <summary>
    ''' Returns True when consulta yields at least one row. With no rows, or on any error, it
    ''' returns False after a message box.
    ''' </summary>
    Function existe_valor_en_tabla(consulta As String) As Boolean

        Dim existe As Boolean = False

        Dim dt_err As MySqlConnector.MySqlDataReader
        Dim o_sql As New Conexion(Nothing)

        If o_sql.IsOpen = False Then
            o_sql.AbrirConexion(True)
        End If

        Try
            dt_err = o_sql.Consulta(consulta)

            'comprobamos si devuelve un registro
            If Not dt_err.HasRows Then
                dt_err.Close()
                o_sql.CerrarConexion()
                Exit Try
            End If

            While dt_err.Read
                existe = True
            End While

            dt_err.Close()
            o_sql.CerrarConexion()

        Catch ex As Exception
            o_sql.CerrarConexion()
            MsgBox("Error numero: " & Err.Number & Err.Description)
        End Try

        Return existe

    End Function



End Class
