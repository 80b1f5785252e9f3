' Fills the second-element text boxes from the buttons selected in several option groups, and
' saves the selected unions. Each group box holds a TableLayoutPanel tagged "BTT" whose buttons
' carry Tag 1 when selected, and both handlers find selections by that convention through
' Funciones.ObtenerControles. datos_elemento2 reads one selected value per group and copies it
' into the matching text box inside tlp_elemento2. guardar turns every selected union button into
' an id, awaits guardar_configuracion_uniones, and then calls llenar_gb_datos_uniones.
Imports System.Security.Cryptography
Imports MySqlConnector
Imports NPOI.HSSF.Record
Imports NPOI.POIFS.FileSystem
Imports NPOI.SS.Formula.Functions

Partial Public Class Configurador_uniones
    Inherits Form

    ''' <summary>
    ''' Reads five groups the same way: find the "BTT" panel, then take the text of the first button
    ''' tagged 1; an empty string means nothing was selected.
    ''' </summary>
    Private Async Sub datos_elemento2(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton_recuperado As New TableLayoutPanel
        Dim valor_boton As String = ""
        ' If no panel is tagged "BTT", boton_recuperado stays the new empty panel, so the button
        ' loop below finds nothing and valor_boton remains "".
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elementos)
            If ctrl.Tag = "BTT" Then
                boton_recuperado = ctrl
                Exit For
            End If
        Next
        ' Only the first selected button counts here, so if two buttons carry Tag 1, the later one
        ' is ignored.
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(boton_recuperado)
            If ctrl.Tag = 1 Then
                valor_boton = ctrl.Text
                Exit For
            End If
        Next

        ' The same two-step lookup repeats for diameters, ratings, reductions and coladas, each
        ' feeding its own string.
        Dim boton_recuperado_d As New TableLayoutPanel
        Dim boton_recuperador_diametro As String = ""
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_diametros)
            If ctrl.Tag = "BTT" Then
                boton_recuperado_d = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(boton_recuperado_d)
            If ctrl.Tag = 1 Then
                boton_recuperador_diametro = ctrl.Text
                Exit For
            End If
        Next

        Dim boton_recuperado_r As New TableLayoutPanel
        Dim boton_recuperador_rating As String = ""
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_rating)
            If ctrl.Tag = "BTT" Then
                boton_recuperado_r = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(boton_recuperado_r)
            If ctrl.Tag = 1 Then
                boton_recuperador_rating = ctrl.Text
                Exit For
            End If
        Next

        Dim boton_recuperado_ree As New TableLayoutPanel
        Dim boton_recuperador_ree As String = ""
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_reducciones)
            If ctrl.Tag = "BTT" Then
                boton_recuperado_ree = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(boton_recuperado_ree)
            If ctrl.Tag = 1 Then
                boton_recuperador_ree = ctrl.Text
                Exit For
            End If
        Next

        Dim boton_recuperado_cola As New TableLayoutPanel
        Dim boton_recuperador_cola As String = ""
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            If ctrl.Tag = "BTT" Then
                boton_recuperado_cola = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(boton_recuperado_cola)
            If ctrl.Tag = 1 Then
                boton_recuperador_cola = ctrl.Text
                Exit For
            End If
        Next
        ' This panel is found by Name rather than by Tag, so renaming tlp_elemento2 leaves
        ' tlp_elemento_dos empty and no text box gets written.
        Dim tlp_elemento_dos As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento2)
            If ctrl.Name = "tlp_elemento2" Then
                tlp_elemento_dos = ctrl
                Exit For
            End If
        Next
        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_elemento_dos)
            Dim tb As New TextBox
            tb = ctrl

            ' Text boxes whose names match none of these cases are left untouched.
            Select Case tb.Name
                Case "tb_elemento"
                    ' The length check keeps existing text when a group has no selection: with an
                    ' element chosen but no diameter, tb_elemento is overwritten and tb_diametro
                    ' keeps its old value.
                    If valor_boton.Length > 0 Then
                        tb.Text = valor_boton
                    End If

                Case "tb_diametro"
                    If boton_recuperador_diametro.Length > 0 Then
                        tb.Text = boton_recuperador_diametro
                    End If


                Case "tb_rating"
                    If boton_recuperador_rating.Length > 0 Then
                        tb.Text = boton_recuperador_rating
                    End If

                Case "tb_reduccion"
                    If boton_recuperador_ree.Length > 0 Then
                        tb.Text = boton_recuperador_ree
                    End If

                Case "tb_colada"
                    If boton_recuperador_cola.Length > 0 Then
                        tb.Text = boton_recuperador_cola
                    End If


            End Select
        Next
    End Sub
    ''' <summary>
    ''' Saves the unions currently selected in gb_uniones, then calls llenar_gb_datos_uniones.
    ''' </summary>
    Private Async Sub guardar(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lista As New DataSet
        Dim tlp_botones_seleccionados As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If ctrl.Tag = "BTT" Then
                tlp_botones_seleccionados = ctrl
                Exit For
            End If
        Next

        Dim lista_de_ids_seleccionados As New List(Of String)
        ' Unlike datos_elemento2, this collects every button tagged 1, not just the first, and
        ' maps each button's text to an id through id_dato.
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(tlp_botones_seleccionados)
            Dim boton As New Button
            boton = ctrl
            If boton.Tag = 1 Then
                lista_de_ids_seleccionados.Add(funciones.id_dato(boton.Text))
            End If
        Next
        ' With no selection, the user is told and the handler returns before any save is
        ' attempted.
        If lista_de_ids_seleccionados.Count = 0 Then
            MsgBox("No hay uniones seleccionadas. Proceso cancelado")
            Exit Sub
        End If


        lista = Await guardar_configuracion_uniones(lista_de_ids_seleccionados)


        ' Runs only after the awaited save has returned, so it is called once the save has
        ' finished.
        llenar_gb_datos_uniones()

    End Sub

End Class
