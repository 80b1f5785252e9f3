' Builds two quality-control outputs for the form's current project (asunto_): a daily Excel
' summary of every END requirement with a live link to a remesa or an informe, and a Welding Book
' whose scope comes from the clicked button's Tag. Both handlers are Async Subs that run the
' database or generation work inside Task.Run and report the result with message boxes afterwards.
' The Welding Book handler reads its selection from the form's group boxes, where a button whose
' AccessibleDescription equals 1 counts as selected. It also reads two checkboxes in gb_wb and
' passes everything to Funciones.EnsayosweldingbookAsync, with a ContenedorDeListas carrying the
' suffix, isometric id and per-map print flags.
Partial Public Class Ensayos
    Inherits Form

#Region "WELDING BOOK"

    Public Async Sub generar_excel_resumen_end_remesas_informes(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim table As New DataTable
        ' Estado actual de cada END del proyecto que está en una remesa o tiene informe (vínculos vivos);
        ' el histórico con los vínculos retirados lo saca End_Remesa.
        Dim sql As String = "SELECT a.asunto, un.cod_unidad, i.cod_isometrico, u.cod_union, d.diametro_pulgadas, t.tipo_union, b.cod_ubicacion,
" & EndRemesaPlantillaConsultas.SqlCodSoldadorRemesa(asunto_, "emp") & " AS Soldador, " & End_Remesa.SqlExprItemRequerido("r") & " AS item,
rm.cod_end_remesa, fr.valor AS fecha_end, e.cod_end, inf.cod_end_informe, ri.f_crear,
IF(r.liberado = 1, 'liberado', IF(ri.id_end_informe IS NULL, 'remesa', 'rechazado')) AS estado
FROM gstpr_wm_end_requeridos AS r
INNER JOIN gstpr_wm_end_requeridos_r_i AS ri ON ri.id_end_requerido = r.id_end_requerido AND ri.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones AS u ON u.id_union = r.id_union AND u.f_eliminar IS NULL
INNER JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
LEFT JOIN asuntos AS a ON a.id_asunto = i.id_asunto
LEFT JOIN DodoM_norravex_contrato_unidad AS cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS un ON un.id_unidad = cu.id_unidad
LEFT JOIN gstpr_wm_end AS e ON e.id_end = r.id_end
LEFT JOIN gstpr_wm_end_remesas AS rm ON rm.id_end_remesa = ri.id_end_remesa AND rm.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa AS fr ON fr.id_end_remesa = rm.id_end_remesa AND fr.id_caracteristica = 87 AND fr.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes AS inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales AS g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros AS d ON d.id_diametro = g.diametro
LEFT JOIN gstpr_iso_tipo_union AS t ON t.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_wm_ubicacion AS b ON b.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_wm_datos_produccion_union AS p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
LEFT JOIN empleados AS emp ON emp.cod_empleado = p.soldador1
WHERE r.f_eliminar IS NULL AND i.id_asunto = @id_asunto AND (rm.id_end_remesa IS NOT NULL OR inf.id_end_informe IS NOT NULL)
ORDER BY un.cod_unidad, i.cod_isometrico, u.cod_union, e.orden"
        ' The query runs off the UI thread with the project id bound as @id_asunto. Each row's
        ' estado is derived in SQL: r.liberado = 1 gives 'liberado'; otherwise a link with no
        ' informe gives 'remesa', and one with an informe gives 'rechazado'. For example, an
        ' unreleased requirement whose link has an informe is reported as 'rechazado'.
        Await Task.Run(Async Function()
                           table = funciones.Consulta_datatable_p(sql, New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id_asunto", asunto_)})
                       End Function)

        ' Mismo nombre por día que el histórico (sin el sufijo), en la carpeta de informes.
        Dim ruta As String = "C:\Solvirel_dodom\Control_Calidad\Informes\Resumen_end_" & Now.ToString("yyyy-MM-dd") & ".xlsx"
        Dim formato_excel As New Formatos_Excel(asunto_, _auth_id, id_cliente_)
        ' The success message appears only when the query produced a table and the export returned
        ' True. A Nothing table short-circuits before the export is attempted.
        If table IsNot Nothing AndAlso formato_excel.ExportarDataTableAExcel(table, ruta, "Resumen_END", "End_completo") Then
            MsgBox("Proceso terminado")
        Else
            MsgBox("Se ha producido un error.proceso cancelado")
        End If
    End Sub

    Private Async Sub generar_weldingbook(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(asunto_, _auth_id, id_cliente_)

        ' Iniciar el cronómetro al comenzar el proceso de generación del Welding Book
        Dim cronometro As New Stopwatch()
        cronometro.Start()

        ' The cast assumes the handler is wired only to Buttons, and the scope code is read from
        ' that button's Tag.
        Dim btt As Button = CType(sender, Button)
        Dim ContenedorDeListas As New ContenedorDeListas With {.formulario = Me}
        ' Tag 1 selects a unit, 2 an isometric, 3 a circuit and 0 no selection. Any other value
        ' matches no Case, so every id stays -1.
        Dim tipo As Integer = CInt(btt.Tag)
        Dim sufijo_union As String = ""
        Dim id_unidad As Integer = -1
        Dim id_isometrico As Integer = -1
        Dim id_circuito As Integer = -1
        Dim imprimir_individuales As Boolean = False

        Select Case tipo
            Case 1
                'OBTENER ID UNIDAD
                'ID_DATO OBTIENE EL ID DEL STRING CONTROL.TEXT

                For Each Item As Button In funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
                    ' AccessibleDescription acts as the selection marker, and the first marked
                    ' button wins.
                    If Item.AccessibleDescription = 1 Then
                        id_unidad = funciones.id_dato(CType(Item, ButtonBase).Text)
                        ' The suffix is the text after the first ")". For example, a button
                        ' reading "(5)ABC" gives "_ABC". Text without ")" makes index 1 out of
                        ' range and throws before any generation starts.
                        sufijo_union = "_" & CType(Item, ButtonBase).Text.Split(")"c)(1)
                        Exit For
                    End If
                Next

                If id_unidad = -1 Then
                    MsgBox("No ha seleccionado ninguna unidad. Proceso cancelado")
                    Exit Sub
                End If

                ' Only Yes turns on individual maps; No or Cancel continues without them. In the
                ' confirmation, only No aborts, so Cancel there still proceeds with individual
                ' maps.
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
                    ' The selected isometric is looked for only inside the first TableLayoutPanel
                    ' tagged "BTT" in gb_isometricos. With no such panel, id_isometrico stays -1
                    ' and the run is cancelled.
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
                    For Each Item As Button In funciones.ObtenerControles(Of Button)(btt_)
                        ' Without an Exit For, every marked button overwrites id_circuito, so the
                        ' last marked one in control order is used.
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

            ' No selection is required here: the ids stay -1, the suffix stays empty and no
            ' prompts are shown.
            Case 0
        End Select


        Dim pb_excel As New ProgressBar
        Dim contenedor = CType(btt.Parent, TableLayoutPanel)
        contenedor.Invoke(Sub()
                          End Sub)

        ' This defaults to True, unlike es_solvirel. It becomes False only when a checkbox named
        ' ck_solo_campo exists and is unchecked, so a missing checkbox still means field-only
        ' output.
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

        Try
            ' Esperar a que se complete la tarea de generación del Welding Book
            valor_global = Await Task.Run(Function()
                                              ' The ContenedorDeListas is filled inside the task,
                                              ' just before the call. For tipo 2 the isometric id
                                              ' reaches the generator only through id_ISO, while
                                              ' the unit and circuit ids are passed as -1. Only
                                              ' tipo 1 or 3 sets the individual-print flag, each
                                              ' on its own property.
                                              ContenedorDeListas.Sufijo_Union = sufijo_union
                                              ContenedorDeListas.id_ISO = id_isometrico
                                              If tipo = 1 Then
                                                  ContenedorDeListas.es_Unidades = imprimir_individuales
                                              ElseIf tipo = 3 Then
                                                  ContenedorDeListas.es_Circuitos = imprimir_individuales
                                              End If
                                              Return funciones.EnsayosweldingbookAsync(id_unidad, id_circuito, es_solo_campo, es_solvirel, ContenedorDeListas)
                                          End Function)
        Catch ex As Exception
            ' Any exception from the generation ends up here, and valor_global is forced to False,
            ' so the success message is skipped.
            MessageBox.Show("Error al generar Welding Book: " & ex.Message)
            valor_global = False
        Finally
            contenedor.Invoke(Sub()

                              End Sub)
        End Try

        ' When the generator returns False without throwing, no message of any kind is shown.
        If valor_global = True Then
            MsgBox("Excel(s) generado(s) correctamente")
        End If

        ' Detener el cronómetro al finalizar el proceso de generación del Welding Book
        cronometro.Stop()

    End Sub

#End Region


End Class
