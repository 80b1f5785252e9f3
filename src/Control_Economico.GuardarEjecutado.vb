Imports MySql.Data.MySqlClient

Imports Renci.SshNet
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel
Imports System.Net.Mail
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports OpenPop.Mime.Header
Imports System.Threading

Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    '-----------------------GUARDAR EJECUTADO----------------------------
    Private Sub guardar_ejecutado(sender As Object, e As MouseEventArgs)
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Declaro variables
        Dim _boton_ejecutado As New Button
        _boton_ejecutado = DirectCast(sender, Button)
        Dim _gb_padre As New GroupBox
        Dim _numero_orden As Integer = Integer.Parse(_funciones.gb_padre(_boton_ejecutado).Tag)

        '----BUSCO EL GROUPBOX DONDE ESTA EL TEXTBOX COMENTARIOS----
        Dim _gb_lineas_ejecutado As New GroupBox
        For Each _control In _funciones.ObtenerControles(Of GroupBox)(Me)
            ' If no group box matches, the new empty one is searched. Its panel then has RowCount
            ' 0 and no line is read.
            If _control.Name = "gb_lineas_ot_solvirel_" & _numero_orden Then
                _gb_lineas_ejecutado = _control
                Exit For
            End If
        Next

        '---BUSCO EL TEXTBOX QUE CONTINEN EL COMENTARIO---

        'Declaro si en el textbox comentarios hay datos -bien si no es menor de cero-
        Dim _textbox_comentario As New TextBox
        Dim _comentario As String = ""
        For Each _control In _funciones.ObtenerControles(Of TextBox)(Me)
            If _control.Name = "tb_comentaios_ejecutado" Then
                _textbox_comentario = _control
                ' An empty or missing comment box leaves the comment as an empty string.
                If _textbox_comentario.TextLength > 0 Then

                    _comentario = _textbox_comentario.Text
                End If
                Exit For
            End If
        Next

        '----CAPTURO LA FECHA----
        Dim _datetimepicker_fecha As New DateTimePicker
        Dim _fecha_guarda As String
        For Each _control In _funciones.ObtenerControles(Of DateTimePicker)(Me)
            If _control.Name = "dtp_fecha_ejecutado" Then
                Dim _fecha = _control.Value
                ' The yyyy-MM-dd text is compared directly with f_ejecutar in the queries below.
                _fecha_guarda = _fecha.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next


        '----BUSCO EL TABLELAYOUT DONDE ESTAN LOS TEXTBOX CON LOS QUE DIARIMENTE SE QUIERE SUBIR LOS DATOS----
        Dim _tlp_lineas_ejecutado As New TableLayoutPanel
        For Each _control In _funciones.ObtenerControles(Of TableLayoutPanel)(_gb_lineas_ejecutado)
            If _control.Name = "tlp_lineas_ot_solvirel_" & _numero_orden Then
                _tlp_lineas_ejecutado = _control
                Exit For
            End If
        Next

        '-----CONSTRUCION DEL HASHTABLE Y AÑADIENDO EL ARRAY DE QUALES PRECIARIOS SE HAN EJECUTADO------
        'Declaro variables
        Dim _lista_ejecutado_update As New Hashtable
        Dim _lista_precirios_id As New List(Of String)
        ' The last two rows of the panel are never read. With RowCount 10 only rows 0 to 7 are
        ' scanned.
        For i = 0 To _tlp_lineas_ejecutado.RowCount - 3
            If Not (IsNothing(_tlp_lineas_ejecutado.GetControlFromPosition(0, i))) Then
                'Declaro variables
                Dim _textbox_cantidad_ejec As New TextBox

                _textbox_cantidad_ejec = _tlp_lineas_ejecutado.GetControlFromPosition(0, i)
                ' The id is the fourth underscore-separated part of the textbox name, so
                ' "a_b_c_42" gives 42. A shorter name or a non-numeric part throws.
                Dim _id_preciario As Integer = _textbox_cantidad_ejec.Name.Split("_")(3)
                Dim _cantidad As Decimal = 0

                'Comprobamos si se ha introducido algo valido en el textbox
                If _textbox_cantidad_ejec.Text.Contains(".") Then
                    If _textbox_cantidad_ejec.Text.Split(".")(1).Length <= 2 Then
                        _cantidad = If(IsNumeric(_textbox_cantidad_ejec.Text.Replace(".", ",")), Decimal.Parse(_textbox_cantidad_ejec.Text.Replace(".", ",")), 0D)
                    Else
                        Decimal.TryParse(_textbox_cantidad_ejec.Text, _cantidad)
                    End If
                Else
                    ' Empty or non-numeric text is taken as zero.
                    Decimal.TryParse(_textbox_cantidad_ejec.Text, _cantidad)
                End If

                'Solo se añadiran al arraylist si la cantidad es mayor q cero
                If _cantidad > 0 Then
                    ' Hashtable.Add throws if two textboxes carry the same id.
                    _lista_ejecutado_update.Add(_id_preciario, _cantidad)
                    ' Ids are kept as strings, so the later matches against database values and
                    ' Hashtable keys compare them late-bound.
                    _lista_precirios_id.Add(_id_preciario)
                End If
            End If
        Next

        '-----CAPTURO SI HAY ELEMENTOS GUARDADOS CON LA FECHA EN LA BASE DE DATOS PARA SABER EL ESTADO DE ESAS LINEAS------
        'Declaro las variables
        Dim _consulta_comparacion As New DataTable
        _consulta_comparacion = _funciones.Consulta_datatable("SELECT id_norravex_ce_ejecutado, id_preciario, c_ejecutado FROM DodoM_norravex_ce_ejecutado WHERE f_eliminar IS NULL and f_ejecutar = '" & _fecha_guarda & "' and id_ot = " & _numero_orden)
        'Creo las listas de hashtable donde guardo la informacion de insert y update
        Dim _lita_insert As New List(Of Hashtable)
        Dim _lita_update As New List(Of Hashtable)
        Dim _lista_delete As New List(Of Hashtable)

        'ARRAY DONDE SE GUARDA LOS PRECIRIOS ID QUE SEAN UPDATE O INSERT
        'MODOS:
        'Si en la base de datos está relleno la cantidad y comentario, pero en el grid no, entonces habria que hacer delete.
        'Si en la base de datos está relleno la cantidad y comentario, pero se modica en el grid, entonces se hace un update.
        'Si en la base de datos está vacio, pero en el grid está relleno, entonces se hace un insert con los nuevos datos.
        For Each row In _consulta_comparacion.Rows
            ' This merges the grid ids with ids already saved for this date and order, without
            ' duplicates, so every affected line is visited once.
            If Not _lista_precirios_id.Contains(row("id_preciario")) Then
                _lista_precirios_id.Add(row("id_preciario"))
            End If
        Next

        '-----CREO EL HASHTABLE DE isert o update Y EL DE DELETE------
        Dim _borrar_confirmado As Boolean = False
        If e.Button = MouseButtons.Right Then
            _borrar_confirmado = MsgBox("Quiere eliminar la linea visible", vbYesNoCancel) = MsgBoxResult.Yes
        End If
        For Each row_preciarios In _lista_precirios_id
            'Creo el tabla hash donde se guardan los datos insert o delete que se mandarian a la base de datos
            Dim _datos_modificados As New Hashtable

            'CAPTURAR LA INFORMACION Y VARIABLES PARA GUARDAR EN LA BASE DE DATOS DESDE EL DATATABLE.
            Dim existe_datos As Boolean = False

            'Guardo si existe o no el id_preciario en el grid
            Dim existe_id_preciario As Boolean = False
            Dim _id_norravex_ce_ejecutado As Integer = -1

            'Variables que define el preciario 
            Dim _id_preciario_row As Integer = row_preciarios

            'variables que pueden ser diferentes en el grid respecto a la base de datos
            Dim _c_ejecutado_row As Decimal = Nothing


            ' Only the first saved row per id is used.
            For Each row In _consulta_comparacion.Rows
                If row_preciarios = row("id_preciario") Then
                    existe_datos = True
                    _id_norravex_ce_ejecutado = row("id_norravex_ce_ejecutado")

                    '---OBTENER LOS DATOS VARIABLES
                    _c_ejecutado_row = row("c_ejecutado")
                    Exit For
                End If

            Next

            '-----------------CAPTURAR LOS DATOS DEL GRID------------------------
            For Each _datos As DictionaryEntry In _lista_ejecutado_update
                'cadad dato de precio de la lista
                If _datos.Key = row_preciarios Then
                    existe_id_preciario = True
                    _c_ejecutado_row = _datos.Value
                    Exit For
                End If
            Next

            '-----PRIMER CASO: Se quiere borrar la fila en concreto-----
            If e.Button = MouseButtons.Right Then
                If _borrar_confirmado And existe_datos Then
                    'Condiciones si se actualiza o no
                    _datos_modificados.Add("id_norravex_ce_ejecutado", _id_norravex_ce_ejecutado)

                    '---LO AÑADO A LA TABLA Y FECHA DE BORRAR
                    _datos_modificados.Add("e_eliminar", _auth_id)
                    _datos_modificados.Add("f_eliminar", Now)

                    'Lo añado al hashtable de la lista
                    _lista_delete.Add(_datos_modificados)
                End If

                '==========SEGUNDO CASO: Se quiere modfificar datos o añadir datos.================
            ElseIf e.Button = MouseButtons.Left Then

                ' An id that exists only in the database matches neither branch, so a left click
                ' leaves it as it is.
                If existe_datos And existe_id_preciario Then

                    '----Condicion de QUE SE QUIERA ACTULIZAR UN DATO------------
                    'Condiciones si se actualiza o no
                    _datos_modificados.Add("id_norravex_ce_ejecutado", _id_norravex_ce_ejecutado)
                    _datos_modificados.Add("f_ejecutar", _fecha_guarda)
                    _datos_modificados.Add("id_ot", _numero_orden)
                    _datos_modificados.Add("id_preciario", row_preciarios)
                    _datos_modificados.Add("c_ejecutado", _c_ejecutado_row)
                    _datos_modificados.Add("comentario", _comentario)


                    '---LO AÑADO A LA TABLA
                    _datos_modificados.Add("e_crear", _auth_id)
                    _datos_modificados.Add("f_crear", Now)

                    'Lo añado al hashtable de la lista
                    _lita_update.Add(_datos_modificados)


                    '-----Condicion de QUE SE QUIERA Crear UN DATO------------
                ElseIf Not existe_datos And existe_id_preciario Then

                    '---LO AÑADO A LA TABLA
                    _datos_modificados.Add("f_ejecutar", _fecha_guarda)
                    _datos_modificados.Add("id_ot", _numero_orden)
                    _datos_modificados.Add("id_preciario", row_preciarios)
                    _datos_modificados.Add("c_ejecutado", _c_ejecutado_row)
                    _datos_modificados.Add("comentario", _comentario)

                    '---LO AÑADO A LA TABLA Y FECHA DE AÑADIR
                    _datos_modificados.Add("e_crear", _auth_id)
                    _datos_modificados.Add("f_crear", Now)

                    'Lo añado al hashtable de la lista
                    _lita_insert.Add(_datos_modificados)
                End If
            End If
        Next

        '-----HACER UPDATE, DELETE O INSERT DE LA BASE DE DATOS ----
        Dim _pase_por_consulta As Boolean = False
        ' Stored changes go in this order: updates, then deletes, then inserts.
        If _lita_update.Count <> 0 Then
            _funciones.update_insert_select_multiple_tabla(_lita_update, "DodoM_norravex_ce_ejecutado", "id_norravex_ce_ejecutado")
            _pase_por_consulta = True
        End If

        If _lista_delete.Count <> 0 Then
            Dim _dt As New DataTable
            _funciones.update_multiple_tabla(_lista_delete, "DodoM_norravex_ce_ejecutado", "id_norravex_ce_ejecutado", _dt)
            _pase_por_consulta = True
        End If

        '------CREO LA CONSULTA INSERT------
        If _lita_insert.Count <> 0 Then
            '---ACTUALIZO EL INSERT---
            _funciones.insert_multiple_tabla(_lita_insert, "DodoM_norravex_ce_ejecutado")
            _pase_por_consulta = True
        End If

        '-----REFRESCO LA PÁGINA PARA VISUALIZAR SOLO LA INFORMACIÓN GUARDADA-------
        If _pase_por_consulta Then
            Dim _radio_boton As New RadioButton
            For Each _control In _funciones.ObtenerControles(Of RadioButton)(gb_ots)
                ' Every radio button with this name is checked, because the loop does not stop at
                ' the first match.
                If _control.Name = "rb_cantidad" Then
                    DirectCast(_control, RadioButton).Checked = True
                End If
            Next
            Dim _textbox_id_orden As New TextBox
            For Each _control In _funciones.ObtenerControles(Of TextBox)(gb_ots)
                If _control.Name = "tb_ot" Then
                    _textbox_id_orden = _control
                    ' This blocks the UI thread for two seconds before each reload.
                    Thread.Sleep(2000)
                    seleccionar_ot_funcion(_funciones.id_dato(_textbox_id_orden.Text))
                End If
            Next
            MsgBox("todo OK")
            ' If no tb_ot was found, focus goes to a textbox that is not on the form.
            _textbox_id_orden.Focus()
        End If
    End Sub

    '------CARGAR EJECUTADO POR DIA-------
    Private Sub Ejecutado_dia(sender As Object, e As EventArgs)
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Declaro variables
        Dim _boton_ejecutado As New Button
        _boton_ejecutado = DirectCast(sender, Button)
        Dim _numero_orden As Integer = -1
        For Each _control In _funciones.ObtenerControles(Of Button)(gb_ots)
            If _control.Name = "bt_orden" Then
                ' The order number comes from the text of bt_orden. It stays -1 if the button is
                ' absent, and then no panel name matches.
                _numero_orden = _funciones.id_dato(_control.Text)
                Exit For
            End If
        Next


        '----BUSCO EL GROUPBOX DONDE ESTA EL TEXTBOX COMENTARIOS----
        Dim _gb_lineas_ejecutado As New GroupBox
        For Each _control In _funciones.ObtenerControles(Of GroupBox)(Me)
            If _control.Name = "gb_lineas_ot_solvirel_" & _numero_orden Then
                _gb_lineas_ejecutado = _control
                Exit For
            End If
        Next

        '----CAPTURO LA FECHA----
        Dim _datetimepicker_fecha As New DateTimePicker
        Dim _fecha_guarda As String
        For Each _control In _funciones.ObtenerControles(Of DateTimePicker)(Me)
            If _control.Name = "dtp_fecha_ejecutado" Then
                Dim _fecha = _control.Value
                _fecha_guarda = _fecha.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next


        '----BUSCO EL TABLELAYOUT DONDE ESTAN LOS TEXTBOX CON LOS QUE DIARIMENTE SE QUIERE SUBIR LOS DATOS----
        Dim _tlp_lineas_ejecutado As New TableLayoutPanel
        For Each _control In _funciones.ObtenerControles(Of TableLayoutPanel)(_gb_lineas_ejecutado)
            If _control.Name = "tlp_lineas_ot_solvirel_" & _numero_orden Then
                _tlp_lineas_ejecutado = _control
                Exit For
            End If
        Next

        '----BUSCO EL BOTON DONDE SE GUARDAN LOS EJECUTADOS-----
        Dim _gb_horas_y_columnas As New GroupBox
        For Each _control In _funciones.ObtenerControles(Of GroupBox)(Me)
            ' This matches on Contains, so the first group box whose name holds the prefix is
            ' used.
            If _control.Name.Contains("gb_horas_y_columnas_ot_solvirel") Then
                _gb_horas_y_columnas = _control
                Exit For
            End If
        Next
        Dim _textbox_comentarios As New TextBox
        For Each _control In _funciones.ObtenerControles(Of TextBox)(Me)
            If _control.Name = "tb_comentaios_ejecutado" Then
                _textbox_comentarios = _control
                Exit For
            End If
        Next
        Dim _boton_guarda_ejecutado As New Button
        For Each _control In _funciones.ObtenerControles(Of Button)(_gb_horas_y_columnas)
            If _control.Name = "bt_ejecutado" Then
                _boton_guarda_ejecutado = _control
                Exit For
            End If
        Next
        ' Loading a day enables saving again for that day.
        _boton_guarda_ejecutado.Enabled = True

        '----FILTRO EN DATATABLE PARA SABER SI EXISTE INFORMACION DE LA OT EN LA FECHA----
        Dim consulta_cs As New DataTable

        ' Each price-list line is summed for the chosen date. Total_j is the quantity times the
        ' unit price, so 3 at 12.50 gives 37.50. HAVING keeps only lines that have a saved row.
        consulta_cs = _funciones.Consulta_datatable("SELECT " & vbCrLf &
            vbTab & "IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) AS Cant_j," & vbCrLf &
            vbTab & "IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) * p.precio_unitario  AS Total_j," & vbCrLf &
            vbTab & "j.id_norravex_ce_ejecutado," & vbCrLf &
            vbTab & "p.id_preciario," & vbCrLf &
            "    GROUP_CONCAT(DISTINCT j.comentario) as comentario, " & vbCrLf &
            vbTab & "sum(IF(j.id_norravex_ce_ejecutado IS NULL, 0, j.c_ejecutado)* p.precio_unitario) over w as total_ot_j" & vbCrLf &
            "FROM" & vbCrLf &
            vbTab & "DodoM_ots as n" & vbCrLf &
            vbTab & "LEFT JOIN gstpr_prod_preciario as p ON p.id_asunto=n.id_asunto " & vbCrLf &
            vbTab & "LEFT JOIN DodoM_norravex_ce_ejecutado as j ON j.id_ot=n.id_ot AND p.id_preciario=j.id_preciario  AND j.f_eliminar IS NULL" & vbCrLf &
            vbTab & "WHERE n.f_eliminar IS NULL AND j.f_ejecutar = '" & _fecha_guarda & "' AND n.id_ot = " & _numero_orden & " GROUP BY p.linea, n.id_ot HAVING id_norravex_ce_ejecutado > 0  " & vbCrLf &
            "  window w as (PARTITION BY n.id_ot)" & vbCrLf &
            "  ORDER BY p.id_preciario ASC")


        '----LLENO EL DATAGRID Y EL COMENTARIO DE EJECUCION SEGUN LO ENCONTRADO-----
        'Vacio todas las casillas
        For i = 0 To _tlp_lineas_ejecutado.RowCount - 3
            Dim _textbox_cantidad_ejec As New TextBox
            Dim _label_importe_ejec As New Label
            _textbox_cantidad_ejec = _tlp_lineas_ejecutado.GetControlFromPosition(0, i)
            _label_importe_ejec = _tlp_lineas_ejecutado.GetControlFromPosition(1, i)
            Dim _id_preciario As Integer = _textbox_cantidad_ejec.Name.Split("_")(3)
            ' The value is shown with two decimals and group separators from the current culture.
            _textbox_cantidad_ejec.Text = Format(0D, "##,##0.00")
            _label_importe_ejec.Text = Format(0D, "##,##0.00")
        Next
        '----------------------------------------------------------------------------------------
        _textbox_comentarios.ResetText()
        For Each row In consulta_cs.Rows
            For i = 0 To _tlp_lineas_ejecutado.RowCount - 3
                Dim _textbox_cantidad_ejec As New TextBox
                Dim _label_importe_ejec As New Label
                _textbox_cantidad_ejec = _tlp_lineas_ejecutado.GetControlFromPosition(0, i)
                _label_importe_ejec = _tlp_lineas_ejecutado.GetControlFromPosition(1, i)
                Dim _id_preciario As Integer = _textbox_cantidad_ejec.Name.Split("_")(3)

                'Comparamos si se muestra ese preciario en al ejecutado
                If _id_preciario = row("id_preciario") Then
                    _textbox_cantidad_ejec.Text = Format(CDec(row("Cant_j")), "##,##0.00")
                    _label_importe_ejec.Text = Format(CDec(row("Total_j")), "##,##0.00")
                End If
            Next

            'Escribo el comentario encontrado
            ' A line without a comment leaves the box as it is.
            If IsDBNull(row("comentario")) Then

            Else
                _textbox_comentarios.Text = row("comentario")

            End If
        Next
    End Sub
End Class
