' Lets the user approve or void a certification revision and save its certification lines, reading
' every selection from the form's controls rather than from stored state. The selected revision
' and contract unit are found the same way: a TableLayoutPanel inside a group box is searched for
' the first Button whose AccessibleDescription equals 1, and Funciones.id_dato turns that button's
' text into an id. Approve and void both pass the revision id to cambiar_estado_rev, with states 3
' and 4. Saving reads the first grid in gb_datos, splits its rows into new and existing lines, and
' hands both lists to Funciones.returning_update_multiple for the DodoM_certificacion_lineas
' table. cargar_datos_proyecto uses the shared cargando flag to refuse overlapping runs.
Partial Public Class Certificacion_origen_2
    Inherits Form


    ''' <summary>
    ''' Sets the marked revision to state 3 through cambiar_estado_rev and reports the Boolean
    ''' outcome in a message box; bt_anulada_Click is identical except that it requests state 4.
    ''' </summary>
    Private Async Sub bt_aprobada_Click(sender As Object, e As EventArgs) Handles bt_aprobada.Click
        Dim myFuncion As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim estado As Integer = 3
        Dim id_cert_rev As Integer = -1
        Dim tlp_botones As New TableLayoutPanel
        ' Only the first TableLayoutPanel found in gb_botones is used; if there is none, the empty
        ' panel created above is searched instead and yields no buttons.
        For Each grupbox In myFuncion.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp_botones = grupbox
            Exit For
        Next
        For Each group In myFuncion.ObtenerControles(Of Button)(tlp_botones)
            Dim bt = New Button
            bt = group
            ' The button whose AccessibleDescription compares equal to 1 is the marked revision,
            ' and the comparison converts between string and number at run time. If no button is
            ' marked, id_cert_rev stays -1 when it is passed on.
            If bt.AccessibleDescription = 1 Then
                id_cert_rev = myFuncion.id_dato(bt.Text)
                Exit For
            End If
        Next
        ' The form stays responsive while the state change runs, and the message depends only on
        ' whether the call returned True.
        Dim result = Await cambiar_estado_rev(id_cert_rev, estado)
        If result = True Then
            MsgBox("Proceso realizado correctamente")

        Else
            MsgBox("Se ha producido un error. Proceso cancelado")
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as bt_aprobada_Click, but requests state 4 for the marked revision.
    ''' </summary>
    Private Async Sub bt_anulada_Click(sender As Object, e As EventArgs) Handles bt_anulada.Click
        Dim myFuncion As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim estado As Integer = 4
        Dim id_cert_rev As Integer = -1
        Dim tlp_botones As New TableLayoutPanel
        For Each grupbox In myFuncion.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp_botones = grupbox
            Exit For
        Next
        For Each group In myFuncion.ObtenerControles(Of Button)(tlp_botones)
            Dim bt = New Button
            bt = group
            If bt.AccessibleDescription = 1 Then
                id_cert_rev = myFuncion.id_dato(bt.Text)
                Exit For
            End If
        Next
        Dim result = Await cambiar_estado_rev(id_cert_rev, estado)
        If result = True Then
            MsgBox("Proceso realizado correctamente")

        Else
            MsgBox("Se ha producido un error. Proceso cancelado")
        End If
    End Sub
    ''' <summary>
    ''' Runs at most one load at a time: cargando is checked and set before the progress form is
    ''' shown and cleared only after the awaited task finishes, so a second call during a load exits
    ''' at once.
    ''' </summary>
    Private Async Sub cargar_datos_proyecto()
        Dim myFuncion As New Funciones(id_asunto_, _auth_id, id_cliente_)
        If cargando = True Then
            Exit Sub
        End If
        cargando = True
        ' The progress form is owned by this form, so it stays above it until it is closed after
        ' the task.
        Dim myFrmProgress = New FrmProgress("Cargando datos...")
        myFrmProgress.Show(Me)
        myFrmProgress.BringToFront()
        Dim dt As New DataTable
        Dim dgv_datos As New DataGridView
        Await Task.Run(
            Sub()

            End Sub)

        cargando = False
        myFrmProgress.Close()
    End Sub

    Public Async Sub guardar_lineas_certificacion(sender As Object, e As EventArgs) Handles bt_guardar_revision.Click
        Dim myFunciones As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim bt As New Button
        bt = sender

        Dim dgv_datos As New DataGridView
        ' Only the first DataGridView inside gb_datos is read.
        For Each datagrid As DataGridView In myFunciones.ObtenerControles(Of DataGridView)(Me.gb_datos)
            dgv_datos = datagrid
            Exit For
        Next
        Dim tlp_unidades As New TableLayoutPanel
        For Each ctrl As Control In myFunciones.ObtenerControles(Of TableLayoutPanel)(Me.gb_unidad_contrato)
            ' Unlike the revision panel, the unit panel is picked by its Name, tlp_unidad, rather
            ' than by position.
            If ctrl.Name = "tlp_unidad" Then
                tlp_unidades = ctrl
                Exit For
            End If
        Next
        Dim id_contrato_unidad_ As Integer = -1
        ' vista is a form field: it is reset here and set True only when a marked unit button is
        ' found, so it records whether a unit was selected at the latest save.
        vista = False
        For Each group In myFunciones.ObtenerControles(Of Button)(tlp_unidades)
            Dim bt2 = New Button
            bt2 = group
            If bt2.AccessibleDescription = 1 Then
                vista = True
                id_contrato_unidad_ = myFunciones.id_dato(bt2.Text)
                Exit For
            End If
        Next

        ' Saving needs a selected contract unit. The revision id below is checked in the same way.
        If id_contrato_unidad_ = -1 Then
            MsgBox("Seleccione una unidad para certificar. Proceso cancelado")
            Exit Sub
        End If

        Dim id_cert_revision_ As Integer = -1
        Dim id_ot_ As Integer = -1
        Dim tlp_botones As New TableLayoutPanel
        For Each grupbox In myFunciones.ObtenerControles(Of TableLayoutPanel)(Me.gb_botones)
            tlp_botones = grupbox
            Exit For
        Next
        ' Same rule as in the approve and void handlers: the first button with
        ' AccessibleDescription 1 gives the revision id.
        For Each group In myFunciones.ObtenerControles(Of Button)(tlp_botones)
            Dim bt_group = New Button
            bt_group = group
            If bt_group.AccessibleDescription = 1 Then
                id_cert_revision_ = myFunciones.id_dato(bt_group.Text)
                Exit For
            End If
        Next
        If id_cert_revision_ = -1 Then
            MsgBox("Seleccione una revisión para certificar. Proceso cancelado")
            Exit Sub
        End If

        Dim id_preciario_ As Integer = -1
        Dim id_cert_linea_ As Integer = -1
        Dim cant_ As Decimal = 0
        Dim porc_ As Decimal = 0
        Dim cant_manual_ As Decimal = 0
        Dim porc_manual_ As Decimal = 0


        Dim lista_update As New List(Of Hashtable)
        Dim lista_insert As New List(Of Hashtable)

        For Each fila As DataGridViewRow In dgv_datos.Rows
            Dim skip As Boolean = False
            Dim cantidad_ud As Decimal = 0
            Dim cantidad_ud_manual As Decimal = 0
            ' UD and UD_manual are mapped to -1 for DBNull, to 0 for zero and to the cell value
            ' otherwise, so the skip test below can tell an empty cell from a zero.
            If IsDBNull(fila.Cells("UD").Value) Then
                cantidad_ud = -1
            ElseIf fila.Cells("UD").Value = 0 Then
                cantidad_ud = 0
            Else
                cantidad_ud = fila.Cells("UD").Value
            End If


            If IsDBNull(fila.Cells("UD_manual").Value) Then
                cantidad_ud_manual = -1
            ElseIf fila.Cells("UD_manual").Value = 0 Then
                cantidad_ud_manual = 0
            Else
                cantidad_ud_manual = fila.Cells("UD_manual").Value
            End If
            ' And binds tighter than Or, so a row is skipped when both cells are DBNull, or when
            ' UD_manual is 0 whatever UD holds. Example: UD 5 with UD_manual DBNull is kept; UD 5
            ' with UD_manual 0 is skipped.
            If cantidad_ud = -1 And cantidad_ud_manual = -1 Or cantidad_ud_manual = 0 Then
                skip = True
            End If

            If skip = False Then
                id_preciario_ = fila.Cells("id_preciario").Value
                ' A non-numeric id_cert_linea, such as DBNull for a row not yet stored, becomes -1
                ' and later sends the row to the insert list.
                id_cert_linea_ = Convert.ToInt32(If(IsNumeric(fila.Cells("id_cert_linea").Value), Convert.ToDecimal(fila.Cells("id_cert_linea").Value), -1))
                cant_ = If(IsNumeric(fila.Cells("UD").Value), Convert.ToDecimal(fila.Cells("UD").Value), 0)
                porc_ = If(IsNumeric(fila.Cells("Porc_Avance").Value), Convert.ToDecimal(fila.Cells("Porc_Avance").Value), 0)
                ' When a manual cell is DBNull, the manual value falls back to the computed one:
                ' UD 4 and Porc_Avance 40 with both manual cells empty give cantidad_m 4 and
                ' porcentaje_m 40.
                If Not IsDBNull(fila.Cells("UD_manual").Value) Then
                    cant_manual_ = If(IsNumeric(fila.Cells("UD_manual").Value), Convert.ToDecimal(fila.Cells("UD_manual").Value), 0)
                Else
                    cant_manual_ = If(IsNumeric(fila.Cells("UD").Value), Convert.ToDecimal(fila.Cells("UD").Value), 0)
                End If

                If Not IsDBNull(fila.Cells("Porc_manual").Value) Then
                    porc_manual_ = If(IsNumeric(fila.Cells("Porc_manual").Value), Convert.ToDecimal(fila.Cells("Porc_manual").Value), 0)
                Else
                    porc_manual_ = If(IsNumeric(fila.Cells("Porc_Avance").Value), Convert.ToDecimal(fila.Cells("Porc_Avance").Value), 0)
                End If


                ' Rows with an existing line id go to lista_update with id_cert_linea included;
                ' the rest go to lista_insert without it. id_ot_ is never set in this method, so
                ' id_ot is always the string Null. Both dictionaries carry e_crear and f_crear.
                If id_cert_linea_ = -1 Then
                    Dim ht_insert As New Hashtable From {
                                            {"id_cert_revision", id_cert_revision_},
                                            {"id_ot", IIf(id_ot_ = -1, "Null", id_ot_)},
                                            {"id_contrato_unidad", id_contrato_unidad_},
                                            {"id_preciario", id_preciario_},
                                            {"cantidad", cant_},
                                            {"porcentaje", porc_},
                                            {"cantidad_m", cant_manual_},
                                            {"porcentaje_m", porc_manual_},
                                            {"e_crear", _auth_id},
                                            {"f_crear", Now}
                        }
                    lista_insert.Add(ht_insert)
                Else
                    Dim ht_update = New Hashtable From {
                                            {"id_cert_linea", id_cert_linea_},
                                            {"id_cert_revision", id_cert_revision_},
                                            {"id_ot", IIf(id_ot_ = -1, "Null", id_ot_)},
                                            {"id_contrato_unidad", id_contrato_unidad_},
                                            {"id_preciario", id_preciario_},
                                            {"cantidad", cant_},
                                            {"porcentaje", porc_},
                                            {"cantidad_m", cant_manual_},
                                            {"porcentaje_m", porc_manual_},
                                            {"e_crear", _auth_id},
                                            {"f_crear", Now}
                        }
                    lista_update.Add(ht_update)
                End If
            End If
        Next
        Dim update_to_update As Boolean = True
        Dim dt_insert As New DataTable
        Dim dt_update As New DataTable
        Dim dt_completo As New DataTable
        ' Both lists go through the same Funciones call with table DodoM_certificacion_lineas, key
        ' column id_cert_linea and the shared dt_completo; each call is made only when its list is
        ' not empty.
        If lista_update.Count <> 0 Then
            Dim dr = Await myFunciones.returning_update_multiple(lista_update, "DodoM_certificacion_lineas", "id_cert_linea", dt_completo, "guardar_lineas_certificacion")


        End If

        If lista_insert.Count <> 0 Then
            Dim dr = Await myFunciones.returning_update_multiple(lista_insert, "DodoM_certificacion_lineas", "id_cert_linea", dt_completo, "guardar_lineas_certificacion")
        End If

        If update_to_update = True Then
            MsgBox("Proceso concluido correctamente")
        Else
            MsgBox("Se ha producido un error. Revisar proceso")
        End If
    End Sub

End Class
