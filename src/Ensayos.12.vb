Partial Public Class Ensayos
    Inherits Form

#Region "WELDING BOOK"

    Public Async Sub generar_excel_resumen_end_remesas_informes(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim table As New DataTable
        Await Task.Run(Async Function()

                       End Function)

    End Sub

    Private Async Sub generar_weldingbook(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(asunto_, _auth_id, id_cliente_)

        ' Iniciar el cronómetro al comenzar el proceso de generación del Welding Book
        Dim cronometro As New Stopwatch()
        cronometro.Start()

        ' The sender must be a Button whose Tag converts to an integer: 1 selects a unit, 2 an
        ' isometric, 3 a circuit.
        Dim btt As Button = CType(sender, Button)
        Dim ContenedorDeListas As New ContenedorDeListas
        Dim tipo As Integer = CInt(btt.Tag)
        Dim sufijo_union As String = ""
        ' -1 means nothing selected; cases 1 to 3 cancel when their id is still -1 after the
        ' search.
        Dim id_unidad As Integer = -1
        Dim id_isometrico As Integer = -1
        Dim id_circuito As Integer = -1
        Dim imprimir_individuales As Boolean = False

        Select Case tipo
            Case 1
                'OBTENER ID UNIDAD
                'ID_DATO OBTIENE EL ID DEL STRING CONTROL.TEXT

                For Each Item As Button In funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
                    ' The selected button is the one whose AccessibleDescription equals 1; the
                    ' first match wins.
                    If Item.AccessibleDescription = 1 Then
                        id_unidad = funciones.id_dato(CType(Item, ButtonBase).Text)
                        ' The text must contain ")"; the part after the first ")" becomes the
                        ' suffix, so "(12)U-100" gives "_U-100".
                        sufijo_union = "_" & CType(Item, ButtonBase).Text.Split(")"c)(1)
                        Exit For
                    End If
                Next

                If id_unidad = -1 Then
                    MsgBox("No ha seleccionado ninguna unidad. Proceso cancelado")
                    Exit Sub
                End If

                ' Only Yes turns on individual maps; No or Cancel goes on without them. On the
                ' confirmation only No cancels, so Cancel still continues.
                If MsgBox("Quieres imprimir todos los weldingmap individuales del área seleccionada", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    imprimir_individuales = True
                    If MsgBox("Ha seleccionado imprimir todos los WM individuales de toda el área. ¿Continuar?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If

            Case 2
                Dim btt_ As TableLayoutPanel = Nothing
                'OBTENER ID ISOMETRICO
                'ID_DATO OBTIENE EL ID DEL STRING CONTROL.TEXT

                For Each Item As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_isometricos)
                    ' The item buttons live in the panel tagged "BTT"; without one the id
                    ' stays -1 and the process cancels.
                    If Item.Tag = "BTT" Then
                        btt_ = Item
                        Exit For
                    End If
                Next
                If btt_ IsNot Nothing Then
                    For Each Item As Button In funciones.ObtenerControles(Of Button)(btt_)
                        If Item.AccessibleDescription = 1 Then
                            id_isometrico = funciones.id_dato(CType(Item, ButtonBase).Text)
                            Exit For
                        End If
                    Next
                End If

                If id_isometrico = -1 Then
                    MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
                    Exit Sub
                End If

            Case 3
                Dim btt_ As TableLayoutPanel = Nothing
                'OBTENER ID CIRCUITO
                'ID_DATO OBTIENE EL ID DEL STRING CONTROL.TEXT

                For Each Item As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_circuitos)
                    If Item.Tag = "BTT" Then
                        btt_ = Item
                        Exit For
                    End If
                Next

                If btt_ IsNot Nothing Then
                    ' This loop has no Exit For, so with several buttons marked the last one
                    ' wins.
                    For Each Item As Button In funciones.ObtenerControles(Of Button)(btt_)
                        If Item.AccessibleDescription = 1 Then
                            id_circuito = funciones.id_dato(CType(Item, ButtonBase).Text)
                        End If
                    Next
                End If
                If id_circuito = -1 Then
                    MsgBox("No ha seleccionado ningún circuito. Proceso cancelado")
                    Exit Sub
                End If

                If MsgBox("Quieres imprimir todos los weldingmap individuales del circuito seleccionado", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                    imprimir_individuales = True
                    If MsgBox("Ha seleccionado imprimir todos los WM individuales de todo el Circuito. ¿Continuar?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If

            ' Tag 0 asks nothing and runs the generation with every id at -1.
            Case 0
        End Select


        Dim pb_excel As New ProgressBar
        ' The button's parent must be a TableLayoutPanel or this cast throws.
        Dim contenedor = CType(btt.Parent, TableLayoutPanel)
        contenedor.Invoke(Sub()
                          End Sub)

        ' Stays True unless a checkbox named ck_solo_campo exists and is unchecked.
        Dim es_solo_campo As Boolean = True
        For Each ck As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_wb)
            If ck.Name = "ck_solo_campo" AndAlso ck.Checked = False Then
                es_solo_campo = False
                Exit For

            End If
        Next
        ' Stays False unless a checkbox named ck_solvirel exists and is checked.
        Dim es_solvirel As Boolean = False
        For Each ck As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_wb)
            If ck.Name = "ck_solvirel" AndAlso ck.Checked Then
                es_solvirel = True
                Exit For
            End If
        Next

        Dim valor_global As Boolean = False

        ' An exception thrown inside the task is raised at the Await and handled by this
        ' Catch.
        Try
            ' Esperar a que se complete la tarea de generación del Welding Book
            valor_global = Await Task.Run(Function()
                                              ContenedorDeListas.Sufijo_Union = sufijo_union
                                              ContenedorDeListas.id_ISO = id_isometrico
                                              ' Only the flag for the current type is set. id_ISO
                                              ' is always assigned and stays -1 for units and
                                              ' circuits.
                                              If tipo = 1 Then
                                                  ContenedorDeListas.es_Unidades = imprimir_individuales
                                              ElseIf tipo = 3 Then
                                                  ContenedorDeListas.es_Circuitos = imprimir_individuales
                                              End If
                                              Return funciones.EnsayosweldingbookAsync(id_unidad, id_circuito, es_solo_campo, es_solvirel, ContenedorDeListas)
                                          End Function)
        Catch ex As Exception
            MessageBox.Show("Error al generar Welding Book: " & ex.Message)
            valor_global = False
        Finally
            contenedor.Invoke(Sub()

                              End Sub)
        End Try

        ' The success message appears only when the generation returns True; the error path
        ' leaves it False.
        If valor_global = True Then
            MsgBox("Excel(s) generado(s) correctamente")
        End If

        ' Detener el cronómetro al finalizar el proceso de generación del Welding Book
        cronometro.Stop()

    End Sub

#End Region


End Class
