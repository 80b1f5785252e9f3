Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    Public Function Gb_Zot() As GroupBox

        ' The helper is built from the form's current matter, user and client, so the queries
        ' below reflect those values at the moment of the call.
        Dim zasuntos As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim gb_Wot As New GroupBox
        gb_Wot.Name = "gb_Wot"
        gb_Wot.Text = "Orden Trabajo"
        gb_Wot.Dock = DockStyle.Fill
        gb_Wot.Font = New Font(gb_Wot.Font, FontStyle.Bold)

        ' Only work orders of the current matter that have no f_eliminar value are listed; each
        ' code joins cod_ot and indice with a dash, so cod_ot A12 with indice 3 is shown as A12-3.
        Dim str_select As String = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        ' Stored in a form field rather than a local, so the list stays reachable after this
        ' method returns and is what the autocomplete below searches.
        todos_datos = zasuntos.consulta_lista_string(str_select)

        Dim tlp_Wot As New TableLayoutPanel
        ' Creates an 11-column by 5-row grid; the positions used further down (columns 0 to 10,
        ' rows 0 to 4) depend on these counts.
        tlp_Wot = zasuntos.crear_tlp(11, 5, "tlp_Wot", 0)
        tlp_Wot.ColumnStyles.Clear()
        ' Existing styles are cleared and one equal percent style is added per column, so each of
        ' the 11 columns gets the same share of the width, 1/11 each.
        For i = 0 To tlp_Wot.ColumnCount - 1 ' Columns
            tlp_Wot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_Wot.ColumnCount)) ' asignas valor a colmumnas
        Next


        tlp_Wot.RowStyles.Clear()
        ' Same equal split for the rows, five rows of 1/5 each.
        For i = 0 To tlp_Wot.RowCount - 1 ' Rows
            tlp_Wot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_Wot.RowCount)) ' asignas valor a filas
        Next
        tlp_Wot.Dock = DockStyle.Fill

        '(11)GRUPO OT////////////////////////////////////////////////////////////////////////////////////////////////////////////
        'textbox lighting gris
        Dim txt_Zot As New TextBox
        Dim bt_añadir As New Button
        Dim bt_eliminar As New Button
        ' The first argument picks the kind of control; this file uses 2 for text boxes, 4 for
        ' labels and 5 for buttons.
        txt_Zot = zasuntos.crear_cuadro_herramienta(2, "txt_Zot", "", 0, 1)
        txt_Zot.Font = New Font("Tahoma", 16, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente

        Dim lbx_Wot As New ListBox
        lbx_Wot.Name = "lbx_Wot"
        ' The list starts hidden; it is the drop-down target for the autocomplete and sits under
        ' the text box in the grid.
        lbx_Wot.Visible = False
        lbx_Wot.Dock = DockStyle.Fill
        ' The date is turned into a short date string once, here, so the Empleado object keeps the
        ' date that was selected when the panel was built.
        Dim emp_autocompletar As New Empleado(_auth_id, todos_datos, dtp_fecha.Value.ToShortDateString)
        ' Typing and clicking in the text box are routed to the Empleado object, which receives
        ' the work order list loaded above.
        AddHandler txt_Zot.TextChanged, AddressOf emp_autocompletar.tb_TextChanged
        AddHandler txt_Zot.Click, AddressOf emp_autocompletar.input_Click
        'quita el focus del txt y pasa el foco a la lista
        AddHandler lbx_Wot.KeyUp, AddressOf emp_autocompletar.lista_autocomplete_KeyUp

        Dim tlp_Wbutton As New TableLayoutPanel
        ' Gets a ready-made strip of buttons; the suffix passed in distinguishes this strip from
        ' the one built in Gb_Zempleados.
        tlp_Wbutton = zasuntos.tlp_Zbutton("_ot")

        '//botones
        For Each bt As Button In zasuntos.ObtenerControles(Of Button)(tlp_Wbutton)
            ' Handlers are matched by button name, so renaming a button in the helper silently
            ' leaves it without a click handler.
            If bt.Name = "bt_añadir" Then
                Dim boton As New Button
                AddHandler bt.Click, AddressOf Abrir_form_nueva_ot
            ElseIf bt.Name = "bt_eliminar" Then
                Dim boton As New Button
                AddHandler bt.Click, AddressOf Abrir_form_control_economico
            ElseIf bt.Name = "bt_actualizar" Then
                Dim boton As New Button
                AddHandler bt.Click, AddressOf Abrir_form_produccion_equipos

            End If
        Next
        ' Text box on row 1 spans columns 0-3; the list below it spans the same columns over rows
        ' 2-4; the button strip takes columns 4-6 of row 1.
        tlp_Wot.Controls.Add(txt_Zot, 0, 1)
        tlp_Wot.SetColumnSpan(txt_Zot, 4)
        tlp_Wot.Controls.Add(lbx_Wot, 0, 2)
        tlp_Wot.SetColumnSpan(lbx_Wot, 4)
        tlp_Wot.SetRowSpan(lbx_Wot, 3)
        tlp_Wot.Controls.Add(tlp_Wbutton, 4, 1)
        tlp_Wot.SetColumnSpan(tlp_Wbutton, 3)


        'textbox
        Dim lb_inicio As Label
        lb_inicio = zasuntos.crear_cuadro_herramienta(4, "lb_inicio", "Inicio", 0, 1)
        lb_inicio.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim txtb_inicio As TextBox
        txtb_inicio = zasuntos.crear_cuadro_herramienta(2, "txtb_inicio", "", 0, 1)
        txtb_inicio.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        ' These value boxes are read-only and created empty; this method fills none of them.
        txtb_inicio.ReadOnly = True

        Dim lb_fin As Label
        lb_fin = zasuntos.crear_cuadro_herramienta(4, "lb_fin", "Fin", 0, 1)
        lb_fin.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim txtb_fin As TextBox
        txtb_fin = zasuntos.crear_cuadro_herramienta(2, "txtb_fin", "", 0, 1)
        txtb_fin.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_fin.ReadOnly = True

        Dim lb_sin_act As Label
        lb_sin_act = zasuntos.crear_cuadro_herramienta(4, "lb_sin_act", "Dias Sin Activ.", 0, 1)
        lb_sin_act.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim txtb_sin_act As TextBox
        txtb_sin_act = zasuntos.crear_cuadro_herramienta(2, "txtb_sin_act", "", 0, 1)
        txtb_sin_act.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_sin_act.ReadOnly = True

        Dim lb_ult_dia As Label
        lb_ult_dia = zasuntos.crear_cuadro_herramienta(4, "lb_ult_dia", "Ultimo Dia Trab.", 0, 1)
        lb_ult_dia.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim txtb_ult_dia As TextBox
        txtb_ult_dia = zasuntos.crear_cuadro_herramienta(2, "txtb_ult_dia", "", 0, 1)
        txtb_ult_dia.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_ult_dia.ReadOnly = True

        Dim txtb_descr As TextBox
        txtb_descr = zasuntos.crear_cuadro_herramienta(2, "txtb_descr", "", 0, 1)
        txtb_descr.Font = New Font("Tahoma", 10, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente
        txtb_descr.ReadOnly = True
        txtb_descr.Multiline = True

        ' Inicio and Fin sit on rows 0 and 1 with the label in column 8 and the value across
        ' columns 9-10.
        tlp_Wot.Controls.Add(lb_inicio, 8, 0)
        tlp_Wot.SetColumnSpan(lb_inicio, 1)
        tlp_Wot.Controls.Add(txtb_inicio, 9, 0)
        tlp_Wot.SetColumnSpan(txtb_inicio, 2)

        tlp_Wot.Controls.Add(lb_fin, 8, 1)
        tlp_Wot.SetColumnSpan(lb_fin, 1)
        tlp_Wot.Controls.Add(txtb_fin, 9, 1)
        tlp_Wot.SetColumnSpan(txtb_fin, 2)

        ' Row 2 holds two label/value pairs side by side: days without activity in columns 4-6 and
        ' last worked day in columns 7-10.
        tlp_Wot.Controls.Add(lb_sin_act, 4, 2)
        tlp_Wot.SetColumnSpan(lb_sin_act, 2)
        tlp_Wot.Controls.Add(txtb_sin_act, 6, 2)
        tlp_Wot.SetColumnSpan(txtb_sin_act, 1)

        tlp_Wot.Controls.Add(lb_ult_dia, 7, 2)
        tlp_Wot.SetColumnSpan(lb_ult_dia, 2)
        tlp_Wot.Controls.Add(txtb_ult_dia, 9, 2)
        tlp_Wot.SetColumnSpan(txtb_ult_dia, 2)

        ' The multiline description fills the bottom right block, columns 4-10 over rows 3 and 4.
        tlp_Wot.Controls.Add(txtb_descr, 4, 3)
        tlp_Wot.SetColumnSpan(txtb_descr, 7)
        tlp_Wot.SetRowSpan(txtb_descr, 2)

        'BOTONES////////////////////////////////////////////////////////////
        Dim buttons As New DataTable
        ' Button definitions come from the database: element 1 rows, either common to all clients
        ' (null id_cliente) or belonging to the current client.
        buttons = zasuntos.Consulta_datatable("SELECT * FROM DodoM_campos WHERE is_button = '1' AND id_element = '1' AND (id_cliente IS NULL OR id_cliente = " & _id_cliente & ")")
        ' Each row must provide cod_campo, id_campo, imagen_button, tooltip, columna and fila; the
        ' row's columna and fila choose the grid cell.
        For Each row As Object In buttons.Rows
            Dim toolTip As New ToolTip ' para guardar un valor para cada boton

            Dim newbutton As Button
            newbutton = zasuntos.crear_cuadro_herramienta(5, row("cod_campo"), "", row("id_campo"), 1)
            '----imagen
            Dim imageName As String = row("imagen_button")
            ' The image is looked up by name in the project resources; ResourceManager.GetObject
            ' returns Nothing for an unknown name, leaving the button without a background image.
            newbutton.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
            newbutton.BackgroundImageLayout = ImageLayout.Zoom
            newbutton.TextImageRelation = TextImageRelation.Overlay

            ' A null tooltip column becomes an empty string, because a DBNull value cannot be
            ' passed as tooltip text.
            toolTip.SetToolTip(newbutton, If(IsDBNull(row("tooltip")), "", row("tooltip"))) 'tooltip, text

            tlp_Wot.Controls.Add(newbutton, row("columna"), row("fila")) 'control, columna, fila
        Next

        'Añadir los controles, y un tamaño de fuente al grupo
        gb_Wot.Controls.Add(tlp_Wot)
        ' The only direct child is the grid, so it gets the regular version of the group's bold
        ' font and child controls without their own font inherit it, while the caption stays bold.
        For Each tlpControl As Control In gb_Wot.Controls

            tlpControl.Font = New Font(gb_Wot.Font, FontStyle.Regular)
        Next
        Return gb_Wot

    End Function

    ''' <summary>
    ''' Builds the employee hours panel on a 6 by 6 grid and embeds the contract totals panel in its
    ''' lower half; like Gb_Zot it returns a new, unparented group box.
    ''' </summary>
    Public Function Gb_Zempleados() As GroupBox

        Dim zasuntos As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim Gb_Wempleados As New GroupBox
        Gb_Wempleados.Name = "gb_Wempleados"
        Gb_Wempleados.Text = "HR/HCL"
        Gb_Wempleados.Dock = DockStyle.Fill
        Gb_Wempleados.Font = New Font(Gb_Wempleados.Font, FontStyle.Bold)

        Dim tlp_Wempleados As New TableLayoutPanel
        ' Six columns and six rows, each later given an equal 1/6 share.
        tlp_Wempleados = zasuntos.crear_tlp(6, 6, "tlp_Wempleados", 0)
        tlp_Wempleados.ColumnStyles.Clear()
        For i = 0 To tlp_Wempleados.ColumnCount - 1 ' Columns
            tlp_Wempleados.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_Wempleados.ColumnCount)) ' asignas valor a colmumnas
        Next
        tlp_Wempleados.RowStyles.Clear()
        For i = 0 To tlp_Wempleados.RowCount - 1
            tlp_Wempleados.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_Wempleados.RowCount)) ' asignas valor a filas
        Next
        tlp_Wempleados.Dock = DockStyle.Fill

        '(13)GRUPO EMPELADOS/////////////////////////////////////////////////////////////////////////////////////////////////////
        'textbox lighting gris
        Dim lb_hr_hcl As Label
        lb_hr_hcl = zasuntos.crear_cuadro_herramienta(4, "lb_hr_hcl", "HR / HCL", 0, 1)
        lb_hr_hcl.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        Dim txtb_hr_hcl As TextBox
        txtb_hr_hcl = zasuntos.crear_cuadro_herramienta(2, "txtb_hr_hcl", "", 0, 1)
        txtb_hr_hcl.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_hr_hcl.ReadOnly = True

        Dim lb_n_e As Label
        lb_n_e = zasuntos.crear_cuadro_herramienta(4, "lb_n_e", "N / E", 0, 1)
        lb_n_e.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        Dim txtb_n_e As TextBox
        txtb_n_e = zasuntos.crear_cuadro_herramienta(2, "txtb_n_e", "", 0, 1)
        txtb_n_e.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_n_e.ReadOnly = True

        Dim lb_impr As Label
        lb_impr = zasuntos.crear_cuadro_herramienta(4, "lb_impr", "Impr.", 0, 1)
        lb_impr.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        Dim txtb_impr As TextBox
        txtb_impr = zasuntos.crear_cuadro_herramienta(2, "txtb_impr", "", 0, 1)
        txtb_impr.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_impr.ReadOnly = True

        '+botones /////////////////////////////////////////

        Dim Tlp_WEmpleados_buttons As New TableLayoutPanel

        ' The same button strip helper as in Gb_Zot, asked for the employees variant.
        Tlp_WEmpleados_buttons = zasuntos.tlp_Zbutton("_empleados")

        '//botones
        For Each bt As Button In zasuntos.ObtenerControles(Of Button)(Tlp_WEmpleados_buttons)
            ' Only bt_añadir gets a click handler here; the other two names are matched but
            ' nothing is attached to them.
            If bt.Name = "bt_añadir" Then
                AddHandler bt.Click, AddressOf Abrir_form_HorasEmpleados
            ElseIf bt.Name = "bt_eliminar" Then
            ElseIf bt.Name = "bt_actualizar" Then
            End If
        Next

        ' Row 0 holds the button strip across columns 0-2; rows 1 and 2 hold HR/HCL and N/E with
        ' labels in columns 0-1 and values in columns 2-3.
        tlp_Wempleados.Controls.Add(Tlp_WEmpleados_buttons, 0, 0)
        tlp_Wempleados.SetColumnSpan(Tlp_WEmpleados_buttons, 3)
        tlp_Wempleados.Controls.Add(lb_hr_hcl, 0, 1)
        tlp_Wempleados.SetColumnSpan(lb_hr_hcl, 2)
        tlp_Wempleados.Controls.Add(txtb_hr_hcl, 2, 1)
        tlp_Wempleados.SetColumnSpan(txtb_hr_hcl, 2)
        tlp_Wempleados.Controls.Add(lb_n_e, 0, 2)
        tlp_Wempleados.SetColumnSpan(lb_n_e, 2)
        tlp_Wempleados.Controls.Add(txtb_n_e, 2, 2)
        tlp_Wempleados.SetColumnSpan(txtb_n_e, 2)

        ' Impr. is stacked vertically instead of side by side: label in row 1 and value in row 2,
        ' both across columns 4-5.
        tlp_Wempleados.Controls.Add(lb_impr, 4, 1)
        tlp_Wempleados.SetColumnSpan(lb_impr, 2)
        tlp_Wempleados.Controls.Add(txtb_impr, 4, 2)
        tlp_Wempleados.SetColumnSpan(txtb_impr, 2)

        'BOTONES////////////////////////////////////////////////////////////
        Dim buttons As DataTable = zasuntos.Consulta_datatable("SELECT * FROM DodoM_campos WHERE is_button = '1' AND id_element = '2' AND (id_cliente IS NULL OR id_cliente = " & _id_cliente & ")")
        For Each row As Object In buttons.Rows
            Dim toolTip As New ToolTip ' para guardar un valor para cada boton

            Dim newbutton As Button
            newbutton = zasuntos.crear_cuadro_herramienta(5, row("cod_campo"), "", row("id_campo"), 1)
            '----imagen
            Dim imageName As String = row("imagen_button")
            newbutton.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
            newbutton.BackgroundImageLayout = ImageLayout.Zoom
            newbutton.TextImageRelation = TextImageRelation.Overlay

            toolTip.SetToolTip(newbutton, If(IsDBNull(row("tooltip")), "", row("tooltip"))) 'tooltip, text

            tlp_Wempleados.Controls.Add(newbutton, row("columna"), row("fila")) 'control, columna, fila
        Next


        'GROUPBOX//////////////////////////////////////////////
        Dim gb_WTotal_horas As New GroupBox
        ' The totals box is built by Gb_ZTotal_horas and fills rows 3-5 across all six columns.
        gb_WTotal_horas = Me.Gb_ZTotal_horas()
        tlp_Wempleados.Controls.Add(gb_WTotal_horas, 0, 3)
        tlp_Wempleados.SetColumnSpan(gb_WTotal_horas, 6)
        tlp_Wempleados.SetRowSpan(gb_WTotal_horas, 3)

        Gb_Wempleados.Controls.Add(tlp_Wempleados)
        ' As in Gb_Zot, only the grid is a direct child, so the nested totals box keeps its own
        ' bold font set in Gb_ZTotal_horas.
        For Each tlpControl As Control In Gb_Wempleados.Controls
            tlpControl.Font = New Font(Gb_Wempleados.Font, FontStyle.Regular)
        Next

        Return Gb_Wempleados

    End Function

    ''' <summary>
    ''' Builds the contract versus actual totals panel as a 3 by 3 grid; it is called from
    ''' Gb_Zempleados and returns a new group box each time.
    ''' </summary>
    Public Function Gb_ZTotal_horas() As GroupBox

        Dim zasuntos As New Funciones(_asunto, _auth_id, _id_cliente)

        'GRUPO HORAS CONTRATO////////////////////////////////////////////////////////////////////////
        Dim gb_WTotal_horas As New GroupBox
        gb_WTotal_horas.Name = "gb_WTotal_horas"
        gb_WTotal_horas.Text = "TOTAL CONTRATO-PRECIARIO"
        gb_WTotal_horas.Dock = DockStyle.Fill
        gb_WTotal_horas.Font = New Font(gb_WTotal_horas.Font, FontStyle.Bold)

        Dim tlp_WTotal_horas As New TableLayoutPanel
        ' A 3 by 3 grid: row 0 holds the column headers, column 0 holds the row headers, and the
        ' four value cells fill the rest.
        tlp_WTotal_horas = zasuntos.crear_tlp(3, 3, "tlp_WTotal_horas", 0)
        tlp_WTotal_horas.ColumnStyles.Clear()
        For i = 0 To tlp_WTotal_horas.ColumnCount - 1 ' Columns
            tlp_WTotal_horas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_WTotal_horas.ColumnCount)) ' asignas valor a colmumnas
        Next

        tlp_WTotal_horas.RowStyles.Clear()
        For i = 0 To tlp_WTotal_horas.RowCount - 1 ' Rows
            tlp_WTotal_horas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_WTotal_horas.RowCount)) ' asignas valor a filas
        Next
        tlp_WTotal_horas.Dock = DockStyle.Fill


        ' MOD and MOI label the two data rows; Contrato and HR/HCL label the two data columns.
        Dim lb_MOD As Label
        lb_MOD = zasuntos.crear_cuadro_herramienta(4, "lb_MOD", "MOD", 0, 1)
        lb_MOD.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim lb_MOI As Label
        lb_MOI = zasuntos.crear_cuadro_herramienta(4, "lb_MOI", "MOI", 0, 1)
        lb_MOI.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim lb_contrato As Label
        lb_contrato = zasuntos.crear_cuadro_herramienta(4, "lb_contrato", "Contrato", 0, 1)
        lb_contrato.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        Dim lb_hr_hcl As Label
        lb_hr_hcl = zasuntos.crear_cuadro_herramienta(4, "lb_hr_hcl", "HR / HCL", 0, 1)
        lb_hr_hcl.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña

        ' The four value boxes are read-only and left empty here.
        Dim txtb_mod_contr As TextBox
        txtb_mod_contr = zasuntos.crear_cuadro_herramienta(2, "txtb_mod_contr", "", 0, 1)
        txtb_mod_contr.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_mod_contr.ReadOnly = True

        Dim txtb_moi_contr As TextBox
        txtb_moi_contr = zasuntos.crear_cuadro_herramienta(2, "txtb_moi_contr", "", 0, 1)
        txtb_moi_contr.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_moi_contr.ReadOnly = True

        Dim txtb_mod_real As TextBox
        txtb_mod_real = zasuntos.crear_cuadro_herramienta(2, "txtb_mod_real", "", 0, 1)
        txtb_mod_real.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_mod_real.ReadOnly = True

        Dim txtb_moi_real As TextBox
        txtb_moi_real = zasuntos.crear_cuadro_herramienta(2, "txtb_moi_real", "", 0, 1)
        txtb_moi_real.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel) 'fuente pequeña
        txtb_moi_real.ReadOnly = True


        ' Cell (0, 0) stays empty as the corner of the header row and header column.
        tlp_WTotal_horas.Controls.Add(lb_MOD, 0, 1)
        tlp_WTotal_horas.Controls.Add(lb_MOI, 0, 2)

        tlp_WTotal_horas.Controls.Add(lb_contrato, 1, 0)
        tlp_WTotal_horas.Controls.Add(lb_hr_hcl, 2, 0)

        ' Contract figures go in column 1 and HR/HCL figures in column 2, with MOD on row 1 and
        ' MOI on row 2.
        tlp_WTotal_horas.Controls.Add(txtb_mod_contr, 1, 1)
        tlp_WTotal_horas.Controls.Add(txtb_moi_contr, 1, 2)
        tlp_WTotal_horas.Controls.Add(txtb_mod_real, 2, 1)
        tlp_WTotal_horas.Controls.Add(txtb_moi_real, 2, 2)

        gb_WTotal_horas.Controls.Add(tlp_WTotal_horas)
        ' Gives the grid the regular version of the group's font while the group caption keeps its
        ' bold font.
        For Each tlpControl As Control In gb_WTotal_horas.Controls
            tlpControl.Font = New Font(gb_WTotal_horas.Font, FontStyle.Regular)
        Next

        Return gb_WTotal_horas


    End Function


End Class
