' Resets the union configurator form to a blank state by searching its group boxes for inner
' panels and resetting the controls found there. First, in each of the two element group boxes, it
' finds the panel by name and clears five named text boxes. Then, in six option group boxes, it
' finds the panel whose Tag is BTT and returns every button in it to Tag 0 with the default system
' colour. Each search goes through one Funciones instance, calling ObtenerControles(Of T) with a
' container and a control type.
Partial Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    Private Async Sub limpiar()
        ' Funciones is built from the form's _asunto, _auth_id and _id_cliente fields, and only
        ' its ObtenerControles lookup is used here.
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_internaElmto1 As New TableLayoutPanel
        ' The first TableLayoutPanel named tlp_elemento1 inside gb_elemento1 is used. If none
        ' matches, the new empty panel created above is kept, so the text box loop below clears
        ' nothing.
        For Each ctrl_internoC In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento1)
            If ctrl_internoC.Name = "tlp_elemento1" Then
                tlp_internaElmto1 = ctrl_internoC
                Exit For
            End If
        Next
        For Each campo In funciones.ObtenerControles(Of TextBox)(tlp_internaElmto1)
            Dim txb_limpiar As TextBox = campo
            ' Only text boxes with these five names are cleared, so any other TextBox in the panel
            ' keeps its text.
            Select Case txb_limpiar.Name
                Case "tb_elemento"
                    txb_limpiar.ResetText()
                Case "tb_diametro"
                    txb_limpiar.ResetText()
                Case "tb_rating"
                    txb_limpiar.ResetText()
                Case "tb_reduccion"
                    txb_limpiar.ResetText()
                Case "tb_colada"
                    txb_limpiar.ResetText()
            End Select
        Next

        Dim tlp_internaElmto2 As New TableLayoutPanel
        ' The second element works the same way, with tlp_elemento2 inside gb_elemento2. Its text
        ' boxes use the same five names as the first element's, so the same cases repeat.
        For Each ctrl_internoC In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento2)
            If ctrl_internoC.Name = "tlp_elemento2" Then
                tlp_internaElmto2 = ctrl_internoC
                Exit For
            End If
        Next
        For Each campo In funciones.ObtenerControles(Of TextBox)(tlp_internaElmto2)
            Dim txb_limpiar As TextBox = campo
            Select Case txb_limpiar.Name
                Case "tb_elemento"
                    txb_limpiar.ResetText()
                Case "tb_diametro"
                    txb_limpiar.ResetText()
                Case "tb_rating"
                    txb_limpiar.ResetText()
                Case "tb_reduccion"
                    txb_limpiar.ResetText()
                Case "tb_colada"
                    txb_limpiar.ResetText()
            End Select
        Next

        Dim tlpElementos As New TableLayoutPanel
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elementos)
            ' This button grid is found by its Tag value BTT rather than by name, so the first
            ' panel in gb_elementos carrying that tag is the one reset.
            If ctrl_interno.Tag = "BTT" Then
                tlpElementos = ctrl_interno
                Exit For
            End If
        Next
        ' Setting Tag to 0 and BackColor to SystemColors.Control returns any highlighted button to
        ' its plain state, for every button in the grid.
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlpElementos)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlpDiametro As New TableLayoutPanel
        ' The diameter grid in gb_diametros gets the same BTT lookup and button reset, and each
        ' group box after it repeats this pattern in its own block.
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_diametros)
            If ctrl_interno.Tag = "BTT" Then
                tlpDiametro = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlpDiametro)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlpRating As New TableLayoutPanel
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_rating)
            If ctrl_interno.Tag = "BTT" Then
                tlpRating = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlpRating)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlpReduccion As New TableLayoutPanel
        ' The reductions grid in gb_reducciones follows the same steps, falling back to an empty
        ' panel if no BTT panel exists.
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_reducciones)
            If ctrl_interno.Tag = "BTT" Then
                tlpReduccion = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlpReduccion)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlpColada As New TableLayoutPanel
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            If ctrl_interno.Tag = "BTT" Then
                tlpColada = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlpColada)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlp_Schedule As New TableLayoutPanel
        ' The schedule grid in gb_schedule is reset the same way as the grids above.
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_schedule)
            If ctrl_interno.Tag = "BTT" Then
                tlp_Schedule = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_Schedule)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next

        Dim tlp_material As New TableLayoutPanel
        ' Material is the sixth and last button grid reset, and as with the others, a group box
        ' without a BTT panel leaves its buttons untouched.
        For Each ctrl_interno In funciones.ObtenerControles(Of TableLayoutPanel)(gb_material)
            If ctrl_interno.Tag = "BTT" Then
                tlp_material = ctrl_interno
                Exit For
            End If
        Next
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_material)
            Dim btn_limpiar As New Button
            btn_limpiar = ctrl
            btn_limpiar.Tag = 0
            btn_limpiar.BackColor = SystemColors.Control
        Next
    End Sub
End Class
