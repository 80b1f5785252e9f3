' Event handlers on the Ensayos form that upload a document, show an isometric's area as a large
' button, and start welding book Excel generation. The upload handler reads the gestor
' configuration for the clicked button's id_cdu. It then takes the id from the TextBox named after
' the principal field and passes it to GestorDocumental.subir_documento. The two area handlers
' turn an isometric id into a unit label by SQL, and area_isometrico builds the button that they
' add to gb_linea. generar_weldingbook_anterior fills a ContenedorDeListas from the selected
' buttons and the gb_wb checkboxes, then runs rellenar_excel_preliminar on a worker thread while a
' marquee progress bar is shown.
Imports System.Security.Cryptography
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Partial Public Class Ensayos
    Inherits Form


    ''' <summary>
    ''' The clicked button's Tag carries id_cdu, which selects the gestor configuration; the
    ''' button's grandparent must be the GroupBox that holds the field TextBoxes.
    ''' </summary>
    Public Async Sub subir_documento_(sender As Button, e As EventArgs)
        Dim U As New Funciones(asunto_, _auth_id, id_cliente_)

        Dim bt As New Button 'Boton seleccionado
        bt = sender

        Dim id_cdu As Integer = bt.Tag
        Dim hs_campos As New Hashtable
        Dim tabla As New TableLayoutPanel
        Dim t_nombreproyecto As New TextBox


        Dim id_gestordocumetal As Integer
        Dim GD As New GestorDocumental(asunto_, _auth_id, id_cliente_, id_cdu)
        Dim tabla_upload As String
        Dim id_ruta As Integer
        Dim hs_tabla As New Hashtable


        ' Only these three keys are copied; if a key is absent, its variable keeps its default (0
        ' or Nothing).
        For Each x As DictionaryEntry In U.consulta_id_gestordocumental(id_cdu)
            If x.Key = "id_gestordocumental" Then
                id_gestordocumetal = x.Value
            ElseIf x.Key = "tabla_upload" Then
                tabla_upload = x.Value
            ElseIf x.Key = "id_ruta" Then
                id_ruta = x.Value
            End If
        Next

        Dim gb_campos As New GroupBox

        gb_campos = bt.Parent.Parent


        ' Picks the principal, non-deleted field of this gestor; LIMIT 1 keeps a single one if
        ' several are flagged, and its cod_campo must equal a TextBox Name in gb_campos.
        Dim cod_pdf As String = U.Consulta_string("SELECT cod_campo FROM gestorDocumental_gestion_upload_campos WHERE is_principal = '1' AND f_eliminar IS NULL 
AND id_gestordocumental = " & id_gestordocumetal & " LIMIT 1;", "cod_campo")

        ' If several TextBoxes share that name the last one wins; if none matches,
        ' t_nombreproyecto stays the empty TextBox created above.
        For Each x As Control In U.ObtenerControles(Of TextBox)(gb_campos)
            If x.Name = cod_pdf Then
                t_nombreproyecto = x
            End If
        Next


        ' The id taken from the TextBox text becomes the only entry in hs_campos, keyed by the
        ' field code.
        Dim string_pdf As String = U.id_dato(t_nombreproyecto.Text)

        hs_campos.Add(cod_pdf, string_pdf)

        Dim _valor As Integer = GD.subir_documento(hs_campos, 1)


        ' -1 is read as a user cancel; every other return value is reported as a successful
        ' upload.
        If _valor = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
        Else
            MsgBox("Documento subido.")
        End If
    End Sub


    ''' <summary>
    ''' Handler wired to the isometric TextBox itself; Val turns text with no leading number into 0,
    ''' and that 0 is then used as the id.
    ''' </summary>
    Private Async Sub buscar_area_isometrico(sender As Object, e As EventArgs)
        Dim U As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim FC As New Funciones_crear_tlp(asunto_, _auth_id, id_cliente_)

        Dim t_isometrico As New TextBox
        t_isometrico = sender

        Dim string_t_isometrico As String = U.id_dato(t_isometrico.Text)

        ' IFNULL prefers the unit abbreviation and falls back to cod_unidad; the LEFT JOINs keep
        ' the isometric row even when its contract unit or unit is missing or deleted, leaving
        ' both columns NULL.
        Dim area As String = U.Consulta_string("SELECT IFNULL(p1.abreviatura, p1.cod_unidad) as area FROM gstpr_wm_isometricos as i 
LEFT JOIN DodoM_norravex_contrato_unidad AS c ON c.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS p1 ON p1.id_unidad = c.id_unidad AND p1.f_eliminar IS NULL
WHERE id_isometrico = " & Val(string_t_isometrico) & ";", "area")

        Dim button_area As New Button
        button_area = Await area_isometrico(area)
        gb_linea.Controls.Add(button_area)
    End Sub

    ''' <summary>
    ''' Variant fired from a ListBox: it takes the first TextBox found in the ListBox's parent, so
    ''' the isometric TextBox must come first in that container.
    ''' </summary>
    Private Async Sub buscar_area_isometrico1(sender As Object, e As EventArgs)
        Dim U As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim lb As New ListBox
        lb = sender

        Dim t_isometrico As New TextBox
        For Each x As TextBox In U.ObtenerControles(Of TextBox)(lb.Parent)
            t_isometrico = x
            Exit For
        Next

        Dim string_t_isometrico As String = U.id_dato(t_isometrico.Text)

        Dim area As String = U.Consulta_string("SELECT IFNULL(p1.abreviatura, p1.cod_unidad) as area FROM gstpr_wm_isometricos as i 
LEFT JOIN DodoM_norravex_contrato_unidad AS c ON c.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS p1 ON p1.id_unidad = c.id_unidad AND p1.f_eliminar IS NULL
WHERE id_isometrico = " & Val(string_t_isometrico) & ";", "area")

        Dim button_area As New Button
        button_area = Await area_isometrico(area)
        gb_linea.Controls.Add(button_area)
    End Sub

    Public Async Function area_isometrico(ByVal area As String) As Task(Of Button)
        Dim U As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim F As New Funciones_crear_tlp(asunto_, _auth_id, id_cliente_)

        'Eliminar todas las areas
        Dim button_area As New Button
        ' Buttons found in gb_linea are removed before the new one is built; the caller then adds
        ' the returned button.
        For Each b As Button In U.ObtenerControles(Of Button)(gb_linea)
            gb_linea.Controls.Remove(b)
        Next

        button_area = U.crear_cuadro_herramienta(5, "bt_area", area, 2, 1)

        ' Set after creation, so this font replaces whatever crear_cuadro_herramienta gave the
        ' button.
        button_area.Font = New Font("Arial", 20, FontStyle.Bold)
        Return button_area
    End Function


    ''' <summary>
    ''' The button Tag chooses the scope: 1 unit, 2 isometric, 3 circuit. An id left at -1 means
    ''' nothing was selected.
    ''' </summary>
    Private Async Sub generar_weldingbook_anterior(sender As Object, e As EventArgs)
        Dim U As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim F As New Funciones_crear_tlp(asunto_, _auth_id, id_cliente_)

        'Inicializamos parametros en la clase con los datos generales que nos indique el usuario.

        Dim F_gestor As New ContenedorDeListas With {.formulario = Me}

        F_gestor.f_u = U 'frm

        Dim bt As New Button
        bt = sender
        F_gestor.id_cdu = bt.Tag

        F_gestor.id_unidad = -1
        F_gestor.id_isometrico = -1
        F_gestor.id_circuitos = -1

        Dim bt_imprimir_todos As New Button
        F_gestor.nombre_unidad = ""
        F_gestor.imprimir_todos = False

        Dim b1 As New Button

        'Recuperamos el id_cdu al que pertenece el botón
        'Si buscamos por todas las unidad o los circuitos no se indica la unidad especifica.

        Select Case F_gestor.id_cdu
            Case 1
                ' A button counts as selected when AccessibleDescription is 1, and the last
                ' selected one wins. nombre_unidad takes the text after the first ")", so "(12)
                ' AREA1" gives "_ AREA1"; text without ")" throws.
                For Each b1 In U.ObtenerControles(Of Button)(gb_unidad_contrato)
                    If b1.AccessibleDescription = 1 Then
                        F_gestor.id_unidad = U.id_dato(b1.Text)
                        F_gestor.nombre_unidad = "_" & b1.Text.Split(")")(1)
                    End If
                Next

                Dim strMessage As String = "Quieres imprimir todos los weldingmap individuales del área seleccionada"
                ' Yes sets imprimir_todos; No or Cancel leave it False and the run continues for
                ' the unit alone.
                Dim x As MsgBoxResult = MsgBox(strMessage, MsgBoxStyle.YesNoCancel)
                If x = vbYes Then
                    F_gestor.imprimir_todos = True
                End If

                If F_gestor.imprimir_todos = True Then
                    Dim strMessage1 As String = "Ha seleccionado imprimir todos los WM individuales de toda el área. ¿Continuar?"
                    ' Only No aborts here; Yes or Cancel both go on with printing everything.
                    Dim x1 As Integer = MsgBox(strMessage1, MsgBoxStyle.YesNoCancel)
                    If x1 = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If

                ' This check comes after both prompts, so the user may answer them before learning
                ' that no unit is selected.
                If F_gestor.id_unidad = -1 Then
                    MsgBox("No ha seleccionado ninguna unidad. Proceso cancelado")
                    Exit Sub
                End If

            Case 2

                Dim tlp As New TableLayoutPanel
                ' Only the first TableLayoutPanel tagged "BTT" is searched; without one, the empty
                ' new panel yields no buttons and the id stays -1.
                For Each cntrl As Control In U.ObtenerControles(Of TableLayoutPanel)(gb_isometricos)
                    If cntrl.Tag = "BTT" Then
                        tlp = cntrl
                        Exit For
                    End If
                Next

                For Each b1 In U.ObtenerControles(Of Button)(tlp)
                    ' Exit For makes the first selected isometric win, unlike cases 1 and 3, where
                    ' the last one wins.
                    If b1.AccessibleDescription = 1 Then
                        F_gestor.id_isometrico = U.id_dato(b1.Text)
                        Exit For
                    End If
                Next

                If F_gestor.id_isometrico = -1 Then
                    MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
                    Exit Sub
                End If


            Case 3

                Dim tlp As New TableLayoutPanel
                For Each cntrl As Control In U.ObtenerControles(Of TableLayoutPanel)(gb_circuitos)
                    If cntrl.Tag = "BTT" Then
                        tlp = cntrl
                        Exit For
                    End If
                Next

                For Each b1 In U.ObtenerControles(Of Button)(tlp)
                    If b1.AccessibleDescription = 1 Then
                        F_gestor.id_circuitos = U.id_dato(b1.Text)
                    End If
                Next

                If F_gestor.id_circuitos = -1 Then
                    MsgBox("No ha seleccionado ningún circuito. Proceso cancelado")
                    Exit Sub
                End If

                Dim strMessage As String = "Quieres imprimir todos los weldingmap individuales del circuito seleccionado"
                Dim x As MsgBoxResult = MsgBox(strMessage, MsgBoxStyle.YesNoCancel)
                If x = vbYes Then
                    F_gestor.imprimir_todos = True
                End If

                If F_gestor.imprimir_todos = True Then
                    Dim strMessage1 As String = "Ha seleccionado imprimir todos los WM individuales de todo el Circuito. ¿Continuar?"
                    Dim x1 As Integer = MsgBox(strMessage1, MsgBoxStyle.YesNoCancel)
                    If x1 = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If

            ' For tag 0, and for any unlisted tag, no selection is read and all three ids stay -1.
            Case 0
        End Select

        'Mostrar el ProgressBar
        Dim progressBar As New ProgressBar
        ' Añade el progress bar a la celda deseada
        Dim tablas1 As New TableLayoutPanel
        tablas1 = bt.Parent
        ' The button's parent must be a TableLayoutPanel; the bar goes in column 3, row 0.
        tablas1.Controls.Add(progressBar, 3, 0)
        progressBar.Style = ProgressBarStyle.Marquee
        progressBar.MarqueeAnimationSpeed = 30
        progressBar.Visible = True
        ' When the checkbox is missing, this defaults to True, and SOLVIREL defaults to False.
        F_gestor.check_isBBBP = True
        ' check_isBBBP becomes False only when a ck_solo_campo checkbox exists and is unchecked.
        For Each cntrl As Control In U.ObtenerControles(Of CheckBox)(gb_wb)
            Dim cb As New CheckBox
            cb = cntrl
            If cntrl.Name = "ck_solo_campo" Then
                If cb.Checked = False Then
                    F_gestor.check_isBBBP = False
                    Exit For
                End If
            End If
        Next

        F_gestor.isSOLVIREL = False
        ' isSOLVIREL becomes True only when a ck_solvirel checkbox exists and is checked.
        For Each cntrl As Control In U.ObtenerControles(Of CheckBox)(gb_wb)
            Dim cb As New CheckBox
            cb = cntrl
            If cntrl.Name = "ck_solvirel" Then
                If cb.Checked = True Then
                    F_gestor.isSOLVIREL = True
                    Exit For
                End If
            End If
        Next

        F_gestor.dt_data_wb = New DataTable
        F_gestor.dt_data_peticiones_wb = New DataTable
        Try

            'Ejectutar tarea
            Await Task.Run(Async Function()
                               F_gestor.rellenar_excel_preliminar()
                           End Function)

            MsgBox("Excel generado correctamente")
        Catch ex As Exception
            MessageBox.Show("Error al generar Welding Book: " & ex.Message)
        End Try

        'Ocultamos el ProgressBar
        progressBar.Visible = False
        ' Reached after success and after a caught error alike, so the bar is always taken out of
        ' the panel.
        tablas1.Controls.Remove(progressBar)

    End Sub




End Class
