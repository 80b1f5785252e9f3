' Builds a grid of joint counts and percentages split into three material columns: A/C, INOX and
' ALEADO. A Funciones helper, built from the form's asunto_, _auth_id and id_cliente_ values,
' creates the table and every button, text box and label. The function places each control by
' column and row and returns the table without adding it to any parent. Row 0 holds the headers.
' Rows 1 to 6 pair a caption spanning columns 0 and 1 with one text box per material, and row 7
' holds one label across all five columns. Clicking any material header runs
' guardar_porcentaje_de_end.
Imports System.Windows.Forms.DataVisualization.Charting
Imports DocumentFormat.OpenXml.Spreadsheet
Imports NPOI.OpenXmlFormats.Wordprocessing
Imports DataGridViewAutoFilter
Partial Public Class Ensayos
    Inherits Form
    ''' <summary>
    ''' Each call creates a fresh helper and a fresh set of controls, so calling it twice gives two
    ''' independent panels. The returned panel is the only link to them, because no control is
    ''' stored in a field of the form.
    ''' </summary>
    Function crear_tlp_porcentaje_end() As TableLayoutPanel
        Dim fun As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim tlp_principal As New TableLayoutPanel
        ' The placements below use columns 0 to 4 and rows 0 to 7, so the table passed back here
        ' must have at least that many cells. Otherwise Controls.Add cannot place them where
        ' intended.
        Dim tlp_porcentaje_end As TableLayoutPanel = fun.crear_tlp(5, 8, "tlp_porcentaje_end", 0)

        Dim bt_tipo_union As New Button
        Dim bt_tipo_end As New Button
        Dim bt_ac As New Button
        Dim bt_inox As New Button
        Dim bt_aleado As New Button
        Dim bt_total As New Button
        Dim bt_porcentaje_requerido As New Button
        Dim bt_marcado As New Button
        Dim bt_porcentaje_marcado As New Button
        Dim bt_porcentaje_ensayado As New Button
        Dim bt_porcentaje_liberado As New Button

        ' These two header cells get empty text and no handler, so the corner above the two-column
        ' caption area stays blank.
        bt_tipo_union = fun.crear_cuadro_herramienta(5, "bt_tipo_union", "", 0, 1)
        bt_tipo_end = fun.crear_cuadro_herramienta(5, "bt_tipo_end", "", 0, 1)

        ' The header text of each material column must stay lined up with the column index used
        ' later. A/C goes to column 2, INOX to 3 and ALEADO to 4, the same columns as the matching
        ' _ac, _inox and _aleado text boxes.
        bt_ac = fun.crear_cuadro_herramienta(5, "bt_ac", "A/C", 0, 1)
        bt_inox = fun.crear_cuadro_herramienta(5, "bt_inox", "INOX", 0, 1)
        bt_aleado = fun.crear_cuadro_herramienta(5, "bt_aleado", "ALEADO", 0, 1)

        ' These six captions label rows 1 to 6 in this order: total joints, required percentage,
        ' marked joints, then marked, tested and released percentages.
        bt_total = fun.crear_cuadro_herramienta(5, "bt_total", "TOTAL UNIONES", 0, 1)
        bt_porcentaje_requerido = fun.crear_cuadro_herramienta(5, "bt_porcentaje_requerido", "% Requerido", 0, 1)
        bt_marcado = fun.crear_cuadro_herramienta(5, "bt_marcado", "Uniones Marcadas", 0, 1)
        bt_porcentaje_marcado = fun.crear_cuadro_herramienta(5, "bt_porcentaje_marcado", "% Marcado", 0, 1)
        bt_porcentaje_ensayado = fun.crear_cuadro_herramienta(5, "bt_porcentaje_ensayado", "% Ensayado", 0, 1)
        bt_porcentaje_liberado = fun.crear_cuadro_herramienta(5, "bt_porcentaje_liberado", "% Liberado", 0, 1)

        ' All three headers share one handler, so that handler cannot tell which material was
        ' clicked from the wiring alone. It has to look at the sender.
        AddHandler bt_ac.Click, AddressOf guardar_porcentaje_de_end
        AddHandler bt_inox.Click, AddressOf guardar_porcentaje_de_end
        AddHandler bt_aleado.Click, AddressOf guardar_porcentaje_de_end

        Dim tb_total_ac As New TextBox
        Dim tb_p_req_ac As New TextBox
        Dim tb_marcado_ac As New TextBox
        Dim tb_p_marcado_ac As New TextBox
        Dim tb_p_ensayado_ac As New TextBox
        Dim tb_p_liberado_ac As New TextBox

        Dim tb_total_inox As New TextBox
        Dim tb_p_req_inox As New TextBox
        Dim tb_marcado_inox As New TextBox
        Dim tb_p_marcado_inox As New TextBox
        Dim tb_p_ensayado_inox As New TextBox
        Dim tb_p_liberado_inox As New TextBox

        Dim tb_total_aleado As New TextBox
        Dim tb_p_req_aleado As New TextBox
        Dim tb_marcado_aleado As New TextBox
        Dim tb_p_marcado_aleado As New TextBox
        Dim tb_p_ensayado_aleado As New TextBox
        Dim tb_p_liberado_aleado As New TextBox

        ' Each name string is distinct and ends in the material suffix, so every cell of the grid
        ' gets its own name.
        tb_total_ac = fun.crear_cuadro_herramienta(2, "tb_total_ac", "", 0, 0)
        ' Only the three required-percentage boxes get 1 as the last argument to
        ' crear_cuadro_herramienta; every other text box gets 0.
        tb_p_req_ac = fun.crear_cuadro_herramienta(2, "tb_p_req_ac", "", 0, 1)
        tb_marcado_ac = fun.crear_cuadro_herramienta(2, "tb_marcado_ac", "", 0, 0)
        tb_p_marcado_ac = fun.crear_cuadro_herramienta(2, "tb_p_marcado_ac", "", 0, 0)
        tb_p_ensayado_ac = fun.crear_cuadro_herramienta(2, "tb_p_ensayado_ac", "", 0, 0)
        tb_p_liberado_ac = fun.crear_cuadro_herramienta(2, "tb_p_liberado_ac", "", 0, 0)

        tb_total_inox = fun.crear_cuadro_herramienta(2, "tb_total_inox", "", 0, 0)
        tb_p_req_inox = fun.crear_cuadro_herramienta(2, "tb_p_req_inox", "", 0, 1)
        tb_marcado_inox = fun.crear_cuadro_herramienta(2, "tb_marcado_inox", "", 0, 0)
        tb_p_marcado_inox = fun.crear_cuadro_herramienta(2, "tb_p_marcado_inox", "", 0, 0)
        tb_p_ensayado_inox = fun.crear_cuadro_herramienta(2, "tb_p_ensayado_inox", "", 0, 0)
        tb_p_liberado_inox = fun.crear_cuadro_herramienta(2, "tb_p_liberado_inox", "", 0, 0)

        tb_total_aleado = fun.crear_cuadro_herramienta(2, "tb_total_aleado", "", 0, 0)
        tb_p_req_aleado = fun.crear_cuadro_herramienta(2, "tb_p_req_aleado", "", 0, 1)
        tb_marcado_aleado = fun.crear_cuadro_herramienta(2, "tb_marcado_aleado", "", 0, 0)
        tb_p_marcado_aleado = fun.crear_cuadro_herramienta(2, "tb_p_marcado_aleado", "", 0, 0)
        tb_p_ensayado_aleado = fun.crear_cuadro_herramienta(2, "tb_p_ensayado_aleado", "", 0, 0)
        tb_p_liberado_aleado = fun.crear_cuadro_herramienta(2, "tb_p_liberado_aleado", "", 0, 0)
        Dim lb_uniones_sin_material As New Label
        ' The label's text starts empty; nothing in this function fills it.
        lb_uniones_sin_material = fun.crear_cuadro_herramienta(4, "lb_uniones_sin_material", "", 0, 1)
        ' Controls.Add(control, column, row) takes the column first. bt_tipo_end therefore sits in
        ' column 1 of row 0, not in row 1.
        tlp_porcentaje_end.Controls.Add(bt_tipo_union, 0, 0)
        tlp_porcentaje_end.Controls.Add(bt_tipo_end, 1, 0)
        tlp_porcentaje_end.Controls.Add(bt_ac, 2, 0)
        tlp_porcentaje_end.Controls.Add(bt_inox, 3, 0)
        tlp_porcentaje_end.Controls.Add(bt_aleado, 4, 0)

        ' Captions go in column 0 only. The column spans set below stretch them over column 1,
        ' which is why no control is ever added to column 1 in rows 1 to 6.
        tlp_porcentaje_end.Controls.Add(bt_total, 0, 1)
        tlp_porcentaje_end.Controls.Add(bt_porcentaje_requerido, 0, 2)


        tlp_porcentaje_end.Controls.Add(bt_marcado, 0, 3)

        tlp_porcentaje_end.Controls.Add(bt_porcentaje_marcado, 0, 4)

        tlp_porcentaje_end.Controls.Add(bt_porcentaje_ensayado, 0, 5)

        tlp_porcentaje_end.Controls.Add(bt_porcentaje_liberado, 0, 6)
        ' Each span of 2 covers columns 0 and 1. Widening a span would overlap the A/C text boxes
        ' in column 2.
        tlp_porcentaje_end.SetColumnSpan(bt_total, 2)
        tlp_porcentaje_end.SetColumnSpan(bt_porcentaje_requerido, 2)
        tlp_porcentaje_end.SetColumnSpan(bt_marcado, 2)
        tlp_porcentaje_end.SetColumnSpan(bt_porcentaje_marcado, 2)
        tlp_porcentaje_end.SetColumnSpan(bt_porcentaje_ensayado, 2)
        tlp_porcentaje_end.SetColumnSpan(bt_porcentaje_liberado, 2)
        ' Row order here must match the caption rows. For example, tb_p_req_ac at (2, 2) sits
        ' beside the "% Requerido" caption at (0, 2).
        tlp_porcentaje_end.Controls.Add(tb_total_ac, 2, 1)
        tlp_porcentaje_end.Controls.Add(tb_p_req_ac, 2, 2)
        tlp_porcentaje_end.Controls.Add(tb_marcado_ac, 2, 3)
        tlp_porcentaje_end.Controls.Add(tb_p_marcado_ac, 2, 4)
        tlp_porcentaje_end.Controls.Add(tb_p_ensayado_ac, 2, 5)
        tlp_porcentaje_end.Controls.Add(tb_p_liberado_ac, 2, 6)

        tlp_porcentaje_end.Controls.Add(tb_total_inox, 3, 1)
        tlp_porcentaje_end.Controls.Add(tb_p_req_inox, 3, 2)
        tlp_porcentaje_end.Controls.Add(tb_marcado_inox, 3, 3)
        tlp_porcentaje_end.Controls.Add(tb_p_marcado_inox, 3, 4)
        tlp_porcentaje_end.Controls.Add(tb_p_ensayado_inox, 3, 5)
        tlp_porcentaje_end.Controls.Add(tb_p_liberado_inox, 3, 6)

        tlp_porcentaje_end.Controls.Add(tb_total_aleado, 4, 1)
        tlp_porcentaje_end.Controls.Add(tb_p_req_aleado, 4, 2)
        tlp_porcentaje_end.Controls.Add(tb_marcado_aleado, 4, 3)
        tlp_porcentaje_end.Controls.Add(tb_p_marcado_aleado, 4, 4)
        tlp_porcentaje_end.Controls.Add(tb_p_ensayado_aleado, 4, 5)
        tlp_porcentaje_end.Controls.Add(tb_p_liberado_aleado, 4, 6)
        ' Spanning 5 columns gives the label the full width of row 7, the last row the layout
        ' uses.
        tlp_porcentaje_end.Controls.Add(lb_uniones_sin_material, 0, 7)
        tlp_porcentaje_end.SetColumnSpan(lb_uniones_sin_material, 5)

        ' The table is returned unattached; the caller decides where it appears.
        Return tlp_porcentaje_end

    End Function
End Class
