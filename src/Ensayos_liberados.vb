' Shows, for one matter, a grid of isometrics or lines with their fabricated-union counts and
' their END release counts, and lets the user open one row's breakdown and one specification's
' percentage table. Load builds the unit buttons, the main grid, the search box, the text filter
' and two toggle panels. Unit, WS/FW/all and ISO/LINEA clicks rebuild the main grid through
' dtg_estado_isometricos, which runs the script that consulta_completa assembles from the three
' other query builders. Every query builder reads the shared fields taller_campo and linea, so a
' toggle must update them before the grid is rebuilt. The selected unit is tracked by giving its
' button Tag = 1. Double-clicking a row fills the breakdown grid and a panel of specification
' buttons, and clicking one of those fills the specification grid.
Imports System.Windows.Forms.DataVisualization.Charting


Public Class Ensayos_liberados
    ''' <summary>
    ''' Passed, together with id_asunto_ and id_cliente_, to every Funciones and Funciones_crear_tlp
    ''' helper this form creates.
    ''' </summary>
    Public _auth_id As String
    Public id_cliente_ As Integer
    Public ids As New Hashtable
    Public id_asunto_ As Integer
    Public id_isometrico As Integer
    ''' <summary>
    ''' Set on Load to the folder returned by crear_directorio, with a trailing backslash.
    ''' </summary>
    Public _ruta As String = ""
    'Codigo tipo -1 todos, 1 Taller, 2 Campo
    Public taller_campo As Integer = 2
    'Codigo Linea: -1 Isométrico, 1 Línea
    Public linea As Integer = -1
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)

    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' asunto and id_cliente arrive as strings and are converted to Integer on assignment, so
    ''' non-numeric text throws InvalidCastException here.
    ''' </summary>
    Sub New(asunto As String, auth_id As String, id_cliente As String)

        Me.id_asunto_ = asunto
        Me._auth_id = auth_id
        Me.id_cliente_ = id_cliente
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Creates the folder, including any missing parent folders, only when it is absent, and
    ''' returns the path with a backslash appended so callers can concatenate file names onto it.
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        '-Si no hay directorio de instaladores en el PC crea uno
        If Not IO.Directory.Exists(ruta) Then
            IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function
    ''' <summary>
    ''' Builds the form in a fixed order. The unit panel and its click handlers come first, because
    ''' the later toggles look for the selected unit button inside it. The main grid then starts
    ''' with no unit filter.
    ''' </summary>
    Private Sub Ensayos_liberados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim this As Funciones = New Funciones(Me.id_asunto_, Me._auth_id, Me.id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(Me.id_asunto_, Me._auth_id, Me.id_cliente_)
        Dim where_unidad As String = "", where_unidad_end = ""
        Me._ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Welding_Book\")
        ' The matter name is read once and appended to the form title.
        Dim asunto As String = this.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        Me.Text &= " del asunto " & asunto
        Dim tlp_unidad As New TableLayoutPanel
        where_unidad = this.texto_consulta_unidad(id_asunto_, 0)
        where_unidad_end = this.texto_consulta_unidad(id_asunto_, 0)
        ' The returned panel must contain a TableLayoutPanel named "tlp_unidad" for the toggles to
        ' find, and one tagged "BTT" for agregar_eventos_button_btt to wire.
        tlp_unidad = this_tlp.generar_tlp_completo_sin_acciones("", 1, 11, 1, where_unidad, 1, "tlp_unidad", 30, 16, where_unidad_end)
        Me.gb_unidad_contrato.Controls.Add(tlp_unidad)
        agregar_eventos_button_btt(Me.gb_unidad_contrato)
        Dim dtg_iso As New DataGridView
        ' -1 means no unit is selected, so consulta_completa adds no WHERE and every isometric of
        ' the matter is listed.
        dtg_iso = dtg_estado_isometricos(-1)
        Me.gb_listado_isometricos.Controls.Add(dtg_iso)
        Dim buscar_tlp As New TableLayoutPanel
        buscar_tlp = this.cargar_tlp_iso
        Me.gb_buscar.Controls.Clear()
        Me.gb_buscar.Controls.Add(buscar_tlp)
        Dim area_tb As New TextBox
        ' Exit For means only the first TextBox found in the search panel gets the double-click
        ' handler.
        For Each area_tb In this.ObtenerControles(Of TextBox)(buscar_tlp)
            AddHandler area_tb.DoubleClick, AddressOf buscar_area_isometrico
            Exit For
        Next
        Dim filtrar_tlp As New TableLayoutPanel
        filtrar_tlp = tlp_filtrar_isometrico()
        Me.gb_filtrar.Controls.Add(filtrar_tlp)
        Dim seleccionar_tlp As New TableLayoutPanel
        ' FW is shown preselected, which matches the default taller_campo = 2.
        seleccionar_tlp = tlp_seleccionar_taller_campo()
        Me.gb_botones.Controls.Add(seleccionar_tlp)
        Dim seleccionar_iso_linea_tlp As New TableLayoutPanel
        ' Neither ISO nor LINEA is highlighted at start, although linea = -1 already puts the grid
        ' in isometric mode.
        seleccionar_iso_linea_tlp = tlp_seleccionar_iso_linea()
        Me.gb_iso_linea.Controls.Add(seleccionar_iso_linea_tlp)
    End Sub
    ''' <summary>
    ''' Removes and disposes the current main, breakdown and specification grids, so that repeated
    ''' rebuilds don't stack grids in the group boxes and no stale detail stays on screen after the
    ''' list changes. Returns the new grid without adding it; every caller adds it to
    ''' gb_listado_isometricos.
    ''' </summary>
    Function dtg_estado_isometricos(id_contrato_unidad As Integer) As DataGridView
        Dim this As Funciones = New Funciones(Me.id_asunto_, Me._auth_id, Me.id_cliente_)
        Dim dtg_listado_inicometricos As New DataGridView
        For Each c In this.ObtenerControles(Of DataGridView)(gb_listado_isometricos)
            If c.Name = "dtg_listado_isometricos" Then
                dtg_listado_inicometricos = c
                Me.gb_listado_isometricos.Controls.Remove(dtg_listado_inicometricos)
                dtg_listado_inicometricos.Dispose()
                Exit For
            End If
        Next
        For Each c In this.ObtenerControles(Of DataGridView)(gb_desglose_isométrico)
            If c.Name = "dtg_datos_isometrico" Then
                dtg_listado_inicometricos = c
                Me.gb_desglose_isométrico.Controls.Remove(dtg_listado_inicometricos)
                dtg_listado_inicometricos.Dispose()
                Exit For
            End If
        Next
        For Each c In this.ObtenerControles(Of DataGridView)(gb_datos_especificacion)
            If c.Name = "dtg_datos_especificacion" Then
                dtg_listado_inicometricos = c
                Me.gb_datos_especificacion.Controls.Remove(dtg_listado_inicometricos)
                dtg_listado_inicometricos.Dispose()
                Exit For
            End If
        Next

        Dim datagrid As New DataGridView
        Dim dt As New DataTable
        ' id_contrato_unidad = -1 gives an unfiltered list. Any other value limits the list to
        ' that unit's isometrics, or to that unit's lines in line mode.
        Dim consulta As String = consulta_completa(id_contrato_unidad)
        dt = this.Consulta_datatable(consulta)
        ' The name "dtg_listado_isometricos" is how this method and evento_filtrar_isometricos
        ' find the grid again later.
        datagrid = this.crear_datagridview(dt, "dtg_listado_isometricos", 31, 0)
        ' Double-clicking a row opens that isometric's or line's breakdown.
        AddHandler datagrid.CellDoubleClick, AddressOf evento_dtg_desglose_isometrico

        Return datagrid
    End Function
    ''' <summary>
    ''' Click handler for a unit button. id_dato derives the unit id from the button text, and a
    ''' result of -1 stops with a message instead of rebuilding.
    ''' </summary>
    Private Sub evento_dtg_estado_isometrico(sender As Object, e As EventArgs)
        Dim this_funciones As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim id_contrato_unidad As Integer = -1
        Dim bt As New Button
        bt = sender
        id_contrato_unidad = this_funciones.id_dato(bt.Text)
        Dim cod_unidad As String = ""
        If id_contrato_unidad <> -1 Then
            Dim dtg As New DataGridView
            dtg = dtg_estado_isometricos(id_contrato_unidad)
            Me.gb_listado_isometricos.Controls.Add(dtg)
            ' The unit code is the text after the first ")". For example, a button reading
            ' "(12)A01" gives "A01".
            cod_unidad = bt.Text.Split(")")(1)
            Me.gb_listado_isometricos.Text = "Listado Isometricos área " & cod_unidad
        Else
            MsgBox("Proceso Cancelado")
        End If
    End Sub

    ''' <summary>
    ''' Row double-click. Header clicks have RowIndex -1, so both ids stay at -1 and the user sees
    ''' "Proceso Cancelado". Which pair of columns is read depends on the current linea mode.
    ''' </summary>
    Private Sub evento_dtg_desglose_isometrico(sender As Object, e As DataGridViewCellEventArgs)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dtg_iso As New DataGridView
        dtg_iso = sender
        Dim id_isometrico As Integer = -1
        Dim cod_isometrico As String = ""
        Dim id_linea As Integer = -1
        Dim cod_linea As String = ""
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim fila As Integer = e.RowIndex
            If Me.linea = -1 Then
                id_isometrico = dtg_iso.Rows(fila).Cells("id_isometrico").Value
                cod_isometrico = dtg_iso.Rows(fila).Cells("cod_isometrico").Value
            Else
                id_linea = dtg_iso.Rows(fila).Cells("id_linea").Value
                cod_linea = dtg_iso.Rows(fila).Cells("linea").Value
            End If
        End If

        Dim dtg_desglose_isometrico As New DataGridView
        If Me.linea = -1 Then
            If id_isometrico <> -1 Then
                ' In isometric mode the line id is passed as -1, so the breakdown query filters by
                ' isometric only. Line mode does the reverse.
                dtg_desglose_isometrico = dtg_desglose_isometricos(id_isometrico, -1)
                Me.gb_desglose_isométrico.Controls.Add(dtg_desglose_isometrico)
                Me.gb_desglose_isométrico.Text = "Desglose Isometrico " & cod_isometrico
                Dim tlp_isometrico_seleccionado As New TableLayoutPanel
                ' Rebuilds the panel of specification buttons for the same isometric or line.
                tlp_isometrico_seleccionado = Me.tlp_isometrico_seleccionado(id_isometrico, -1)
                Me.gb_isometrico.Controls.Add(tlp_isometrico_seleccionado)
            Else
                MsgBox("Proceso Cancelado")
                Exit Sub
            End If
        Else
            If id_linea <> -1 Then
                dtg_desglose_isometrico = dtg_desglose_isometricos(-1, id_linea)
                Me.gb_desglose_isométrico.Controls.Add(dtg_desglose_isometrico)
                Me.gb_desglose_isométrico.Text = "Desglose Linea " & cod_linea
                Dim tlp_isometrico_seleccionado As New TableLayoutPanel
                tlp_isometrico_seleccionado = Me.tlp_isometrico_seleccionado(-1, id_linea)
                Me.gb_isometrico.Controls.Add(tlp_isometrico_seleccionado)
            Else
                MsgBox("Proceso Cancelado")
                Exit Sub
            End If
        End If

    End Sub
    ''' <summary>
    ''' Takes the old breakdown and specification grids out of their group boxes before building the
    ''' new breakdown. Unlike dtg_estado_isometricos, it doesn't dispose them.
    ''' </summary>
    Function dtg_desglose_isometricos(id_isometrico As Integer, id_linea As Integer) As DataGridView
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dtg_listado_inicometricos As New DataGridView
        For Each c In this.ObtenerControles(Of DataGridView)(gb_desglose_isométrico)
            If c.Name = "dtg_datos_isometrico" Then
                dtg_listado_inicometricos = c
                Me.gb_desglose_isométrico.Controls.Remove(dtg_listado_inicometricos)
                Exit For
            End If
        Next
        For Each c In this.ObtenerControles(Of DataGridView)(gb_datos_especificacion)
            If c.Name = "dtg_datos_especificacion" Then
                dtg_listado_inicometricos = c
                Me.gb_datos_especificacion.Controls.Remove(dtg_listado_inicometricos)
                Exit For
            End If
        Next

        Dim datagrid As New DataGridView
        Dim dt As New DataTable
        ' The estado query reads @id_asunto, so the SET is prepended. Replace turns the \' escapes
        ' back into plain quotes. consulta_estado_isometricos writes its quotes that way so the
        ' same text can sit inside the string literal that consulta_completa builds.
        dt = this.Consulta_datatable("SET @id_asunto=" & id_asunto_ & ";" & consulta_estado_isometricos(id_isometrico, id_linea).Replace("\'", "'"))
        datagrid = this.crear_datagridview(dt, "dtg_datos_isometrico", 32, 0)
        ' Hides the column that doesn't apply to the current mode. In isometric mode that is the
        ' line column, and in line mode the isometric code. Only the first matching header is
        ' hidden.
        If id_linea = -1 Then
            For Each column As DataGridViewColumn In datagrid.Columns
                Dim index As Integer = datagrid.Columns.IndexOf(column)
                Dim nombre As String = datagrid.Columns(index).HeaderText
                If nombre = "linea" Then
                    datagrid.Columns(index).Visible = False
                    Exit For
                End If
            Next
        Else
            For Each column As DataGridViewColumn In datagrid.Columns
                Dim index As Integer = datagrid.Columns.IndexOf(column)
                Dim nombre As String = datagrid.Columns(index).HeaderText
                If nombre = "cod_isometrico" Then
                    datagrid.Columns(index).Visible = False
                    Exit For
                End If
            Next
        End If
        Return datagrid
    End Function
    ''' <summary>
    ''' Builds a three-column panel. Row 0 holds a header button for the selected isometric or line,
    ''' and the rows below hold one button per distinct specification of its unions. The filter is
    ''' chosen by Me.linea, not by which id is -1.
    ''' </summary>
    Function tlp_isometrico_seleccionado(id_isometrico As Integer, id_linea As String) As TableLayoutPanel
        Dim this_funciones As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_seleccion As New TableLayoutPanel
        Dim iso As String = ""
        Dim id_especificacion As Integer = -1
        Dim cod_especificacion As String = ""
        Dim where_consulta As String = " AND i.id_isometrico = " & id_isometrico & ";"
        If Me.linea <> -1 Then
            where_consulta = " AND gi.linea = " & id_linea & ";"
        End If
        Dim dt As New DataTable
        dt = this_funciones.Consulta_datatable("SELECT DISTINCT g.cod_especificacion as id_especificacion, e.cod_especificacion, i.cod_isometrico, gi.linea, l.linea as cod_linea FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_uniones as u on u.id_isometrico=i.id_isometrico AND u.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL 
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as gi on gi.id_isometrico=i.id_isometrico AND gi.f_eliminar IS NULL 
LEFT JOIN gstpr_iso_linea as l on l.id_linea=gi.linea
LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=g.cod_especificacion 
WHERE i.f_eliminar IS NULL " & where_consulta)
        ' Removes and disposes only the first TableLayoutPanel found in gb_isometrico, which is
        ' the previous selection panel.
        For Each c As Control In this_funciones.ObtenerControles(Of TableLayoutPanel)(gb_isometrico)
            gb_isometrico.Controls.Remove(c)
            c.Dispose()
            Exit For
        Next
        ' Rows are ceil(count / 3) plus one for the header. For example, 7 result rows give
        ' ceil(2.33) = 3, plus 1, so 4 rows. The count includes rows with a null or repeated
        ' specification, so the panel can have more rows than the buttons fill.
        tlp_seleccion = this_tlp.crear_tlp(3, CInt(Math.Ceiling(dt.Rows.Count / 3)) + 1, "tlp_isometrico_seleccionado", 0)
        Dim columna As Integer = 0
        Dim fila As Integer = 1
        Dim cuenta_especificacion As Integer = 0
        Dim especificaciones_colocadas As New HashSet(Of Integer)
        For Each dataRow In dt.Rows
            ' Rows whose union has no specification are skipped and produce no button.
            If Not IsDBNull(dataRow("id_especificacion")) Then
                ' Skips a spec id that has already been placed.
                If especificaciones_colocadas.Contains(CInt(dataRow("id_especificacion"))) Then
                    Continue For
                End If
                Dim bt As New Button
                ' Never -1 here, because null specification ids were filtered just above.
                id_especificacion = IIf(IsDBNull(dataRow("id_especificacion")), -1, dataRow("id_especificacion"))
                cod_especificacion = IIf(IsDBNull(dataRow("cod_especificacion")), -1, dataRow("cod_especificacion"))
                ' evento_dtg_datos_especificacion later reads the id back from the button's Tag
                ' and the code from its Text.
                bt = this_funciones.crear_cuadro_herramienta(5, "bt_especificacion_" & id_especificacion, cod_especificacion, id_especificacion, 1)
                AddHandler bt.Click, AddressOf evento_dtg_datos_especificacion
                ' The header button is added only when the first DataTable row carries a
                ' specification. If row 0 has a null specification, the panel gets no header, and
                ' the first specification button still goes to (0, 1).
                If dt.Rows.IndexOf(dataRow) = 0 Then
                    If Me.linea = -1 Then
                        iso = dataRow("cod_isometrico")
                    Else
                        iso = dataRow("cod_linea")
                    End If

                    Dim bt_iso As New Button
                    ' The header button carries the isometric id, or the line id when the
                    ' isometric id is -1.
                    bt_iso = this_funciones.crear_cuadro_herramienta(5, "bt_isometrico", iso, IIf(id_isometrico = -1, id_linea, id_isometrico), 0)
                    tlp_seleccion.Controls.Add(bt_iso, 0, 0)
                    tlp_seleccion.SetColumnSpan(bt_iso, 3)
                    tlp_seleccion.Controls.Add(bt, columna, fila)
                Else
                    tlp_seleccion.Controls.Add(bt, columna, fila)
                End If
                ' Specs fill rightward three to a row, starting on the row below the header,
                ' then move one row down.
                If columna = 2 Then
                    columna = 0
                    fila += 1
                Else
                    columna += 1
                End If

                cuenta_especificacion = dataRow("id_especificacion")
                ' The joins return one row per union-level combination, so recording placed ids
                ' keeps each specification to a single button.
                especificaciones_colocadas.Add(id_especificacion)
            End If
        Next

        Return tlp_seleccion
    End Function
    ''' <summary>
    ''' Specification button click. It rebuilds the specification grid from the id stored in Tag and
    ''' relabels the group box with the button text.
    ''' </summary>
    Private Sub evento_dtg_datos_especificacion(sender As Object, e As EventArgs)
        Dim bt As New Button
        bt = sender
        Dim dtg_datos_especificacion As New DataGridView
        Dim id_especificacion As Integer = bt.Tag
        Dim cod_especificacion As String = bt.Text
        dtg_datos_especificacion = Me.dtg_datos_especificacion(id_especificacion)
        Me.gb_datos_especificacion.Controls.Add(dtg_datos_especificacion)
        Me.gb_datos_especificacion.Text = "Datos Especificació " & cod_especificacion
    End Sub
    ''' <summary>
    ''' Removes the existing specification grid and builds a new one under the same name, so the
    ''' next call can find and replace it.
    ''' </summary>
    Function dtg_datos_especificacion(id_especificacion As Integer) As DataGridView
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dtg_listado_inicometricos As New DataGridView
        For Each c In this.ObtenerControles(Of DataGridView)(gb_datos_especificacion)
            If c.Name = "dtg_datos_especificacion" Then
                dtg_listado_inicometricos = c
                Me.gb_datos_especificacion.Controls.Remove(dtg_listado_inicometricos)
                Exit For
            End If
        Next

        Dim datagrid As New DataGridView
        Dim dt As New DataTable
        Dim consulta As String = consulta_datos_especificacion(id_especificacion)
        dt = this.Consulta_datatable(consulta)
        datagrid = this.crear_datagridview(dt, "dtg_datos_especificacion", 33, 0)
        Return datagrid
    End Function
    Public Function consulta_completa(id_contrato_unidad As Integer) As String
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim where_contrato_unidad As String = ""
        ' With a unit given, isometric mode keeps the isometrics of that unit. Line mode keeps the
        ' lines referenced by those isometrics' general data.
        If id_contrato_unidad <> -1 Then
            If Me.linea = -1 Then
                where_contrato_unidad = " WHERE l.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE id_contrato_unidad = " & id_contrato_unidad & ")"
            Else
                where_contrato_unidad = " WHERE l.id_linea IN (SELECT g.linea FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as g on g.id_isometrico=i.id_isometrico and g.f_eliminar IS null 
WHERE i.f_eliminar IS NULL and i.id_contrato_unidad = " & id_contrato_unidad & ")"
            End If
        End If
        ' Joins each row of liberado to its union counts (u) on the same isometric and
        ' comb_sin_end key, and to its unit info (i). Grouping by isometric plus combination gives
        ' one row of b per isometric and union-type/END combination.
        Dim left_join_consulta = " LEFT JOIN u on u.id_isometrico=l.id_isometrico AND u.comb_sin_end = l.comb_sin_end
LEFT JOIN i on i.id_isometrico=l.id_isometrico
" & where_contrato_unidad & "
GROUP BY l.id_isometrico, l.combinacion_agrupada, l.comb_definida"
        Dim cod_iso_u As String = " l.cod_isometrico "
        Dim id_iso_u = " l.id_isometrico "
        Dim campo_id_iso_u As String = " b.id_isometrico, b.cod_unidad, b.cod_isometrico, "
        ' Line mode swaps every isometric key for the line key, in the joins, the selected code
        ' and the grouping.
        If Me.linea <> -1 Then
            left_join_consulta = " LEFT JOIN u on u.id_linea=l.id_linea AND u.comb_sin_end = l.comb_sin_end
LEFT JOIN i on i.id_linea=l.id_linea
" & where_contrato_unidad & "
GROUP BY l.id_linea, l.combinacion_agrupada, l.comb_definida"
            cod_iso_u = " l.linea "
            id_iso_u = " l.id_linea "
            campo_id_iso_u = " b.id_linea, b.cod_unidad, b.linea, "
        End If
        ' Passing -1, -1 adds no HAVING clause, so the release state covers every isometric or
        ' line, and the outer WHERE does the unit filtering.
        Dim query_consulta_estado_isometrico = consulta_estado_isometricos(-1, -1)
        ' The sub-queries read @id_asunto, which the SET at the top of the script assigns before
        ' @sql runs.
        Dim query_consulta_u = consulta_cuenta_de_uniones(id_asunto_)
        Dim query_consulta_i = consulta_isometrico_unidad(id_asunto_)
        ' The @cols lists add one "FAB <union type>" column per union type and one "END <union
        ' type> <END code>" column per type/END pair configured in
        ' dodom_especificacion_porcentaje_end, limited to the fixed combination keys in the IN
        ' list. estado is Liberado only when the count of distinct defined combinations equals the
        ' number of rows with comb_lib = 1; for example, 3 combinations with 2 met gives No
        ' Liberado. The outer GROUP BY swaps "l." for "b." because the outer query reads from
        ' alias b.
        Dim consulta_dinamica = " -- 1) Define tu parámetro de entrada
SET @id_asunto     = " & id_asunto_ & ";

-- 2) Inicializa las variables de sesión
SET @cols_fabricado = NULL;
SET @cols_liberado  = NULL;

-- 3) Calcula las columnas dinámicas en una sola SELECT … INTO
SELECT
  GROUP_CONCAT(
    DISTINCT CONCAT(
      'GROUP_CONCAT(DISTINCT CASE WHEN b.id_tipo_union = ''',
        combinacion_tu,
      ''' THEN b.cuenta_fabricado ELSE NULL END) AS `FAB ',
        tipo_union,
      '`'
    )
  ) AS fab,
  GROUP_CONCAT(
    DISTINCT CONCAT(
      'GROUP_CONCAT(DISTINCT CASE WHEN b.combinacion_agrupada = ''',
        combinacion,
      ''' THEN b.cuenta_liberado ELSE NULL END) AS `END ',
        tipo_union_end,
      '`'
    )
  ) AS lib
INTO
  @cols_fabricado,
  @cols_liberado
FROM (
  SELECT DISTINCT
		CONCAT_WS('_',
      IFNULL(e.id_tipo_union,'0')      
    ) AS combinacion_tu,
		t.tipo_union,		
    CONCAT_WS('_',
      IFNULL(e.id_tipo_union,'0'),
      IFNULL(e.id_end,'0')
    ) AS combinacion,
		CONCAT(t.tipo_union, ' ', cod_end) as tipo_union_end
  FROM dodom_especificacion_porcentaje_end e
	LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=e.id_tipo_union
	LEFT JOIN gstpr_wm_end as d on d.id_end=e.id_end
  WHERE CONCAT_WS('_',
          IFNULL(e.id_tipo_union,'0'),
          IFNULL(e.id_end,'0')
        ) IN ('1_3','1_6','6_5','6_6','7_3','7_5','7_6','15_5','15_6') AND e.f_eliminar IS NULL
	ORDER BY LPAD(e.id_tipo_union, 2, 0) ASC
) AS sub;

-- 4) Monta la consulta dinámica, insertando @cols_fabricado y @cols_liberado
SET @sql = CONCAT(
'SELECT
    " & campo_id_iso_u & "
    CASE
       WHEN COUNT(DISTINCT b.comb_definida)
            = SUM(CASE WHEN b.comb_lib = 1 THEN 1 ELSE 0 END)
         THEN \'Liberado\' ELSE \'No Liberado\'
     END AS estado,
    b.ult_f_trabajo, ',
    @cols_fabricado, ', ',
    @cols_liberado, ' 
 FROM (
   WITH liberado AS (" & query_consulta_estado_isometrico & "
),
u as (" & query_consulta_u & "),
i as (" & query_consulta_i & ")
SELECT 
  " & id_iso_u & ",
  i.cod_unidad,
  " & cod_iso_u & ",
  u.cuenta_uniones,
     u.soldadas,
     u.roscadas_bridadas,
     u.soportes,
     l.comb_definida,
     l.combinacion_agrupada,
		 l.id_tipo_union,
		 l.comb_lib,
     CONCAT_WS(\'/\', u.fabricada, u.cuenta_uniones) AS cuenta_fabricado,
     CONCAT_WS(\'/\', l.liberada, l.requeridos)  AS cuenta_liberado,
     u.ult_f_trabajo
   FROM liberado l
" & left_join_consulta & ") AS b
 GROUP BY " & id_iso_u.Replace("l.", "b.") & "
 ORDER BY b.ult_f_trabajo DESC;'
);

-- 5) (Opcional) vé el SQL generado para validar
-- SELECT @sql;

-- 6) Ejecuta la SQL dinámica
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        ' The cells read "done/total". For example, cuenta_fabricado "4/10" means 4 of 10 unions
        ' have a weld date, and cuenta_liberado "1/2" means 1 of 2 required ENDs released. Rows
        ' are ordered by latest work date, newest first.
        Return consulta_dinamica
    End Function


    ''' <summary>
    ''' CTE query for release state per isometric, or per line, and per
    ''' specification/END/union-type/location combination. u counts unions per comb_sin_end key. g
    ''' holds the configured percentages. j_agrupado counts required ENDs and the released ones.
    ''' g_filtrado keeps only configurations whose key occurs in real unions. requeridos =
    ''' CEIL(total * porcentaje / 100); for example, 7 unions at 10% gives CEIL(0.7) = 1. liberada
    ''' is capped at total.
    ''' </summary>
    Public Function consulta_estado_isometricos(id_isometrico As Integer, id_linea As Integer) As String
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim where_id_isometrico As String = ""
        ' HAVING filters after the GROUP BY on the selected id. If both ids are given, the line id
        ' wins because it overwrites the clause.
        If id_isometrico <> -1 Then
            where_id_isometrico = "HAVING id_isometrico = " & id_isometrico
        End If
        If id_linea <> -1 Then
            where_id_isometrico = "HAVING id_linea = " & id_linea
        End If
        Dim select_id_isometrico As String = " j.id_isometrico "
        Dim where_id_isometrico_u As String = " u.id_isometrico "
        Dim join_j As String = " u.id_isometrico "
        ' In line mode the result key, the grouping in u and the join back to u all move to the
        ' line id.
        If Me.linea <> -1 Then
            select_id_isometrico = " j.id_linea "
            where_id_isometrico_u = " l.id_linea "
            join_j = " u.id_linea "
        End If
        Dim aux_join_j As String = ""
        Dim aux_where As String = " WHERE e.f_eliminar IS NULL "
        ' The same taller_campo code restricts both the unions' zona_trabajo and the
        ' configurations' id_ubicacion, so the counts and percentages match in location. -1 leaves
        ' both unrestricted.
        If Me.taller_campo <> -1 Then
            aux_join_j = " AND g.zona_trabajo = " & Me.taller_campo
            aux_where = " WHERE e.f_eliminar IS NULL AND e.id_ubicacion = " & Me.taller_campo
        End If
        Dim return_consulta = "
WITH 
  -- Uniones totales por isométrico agrupadas por combinación sin END
  u AS (
    SELECT 
      u.id_isometrico,
      COUNT(DISTINCT u.id_union) AS cuenta,
      CONCAT_WS(\'_\', IFNULL(g.cod_especificacion,\'0\'), IFNULL(g.tipo_union,\'0\'), IFNULL(g.zona_trabajo,\'0\')) AS comb_sin_end,
	  g.tipo_union,
      l.id_linea,
      l.linea
    FROM gstpr_wm_uniones u
    LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
    LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
    LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = @id_asunto
    WHERE u.f_anular IS NULL AND u.f_eliminar IS NULL AND i.id_asunto = @id_asunto  " & aux_join_j & "
    GROUP BY " & where_id_isometrico_u & ", comb_sin_end
  ),
  
  -- Definición de combinaciones y porcentajes de liberación
    g AS (
    SELECT 
      CONCAT_WS(\'_\', IFNULL(e.id_especificacion,\'0\'), IFNULL(e.id_end,\'0\'), IFNULL(e.id_tipo_union,\'0\'), IFNULL(e.id_ubicacion,\'0\')) AS combinacion,
      CONCAT_WS(\'_\', IFNULL(e.id_especificacion,\'0\'), IFNULL(e.id_tipo_union,\'0\'), IFNULL(e.id_ubicacion,\'0\')) AS comb_sin_end,
      CONCAT_WS(\'_\', IFNULL(e.id_tipo_union,\'0\'), IFNULL(e.id_end,\'0\')) AS combinacion_agrupada,
			e.id_end,
      b.cod_ubicacion,
      p.cod_especificacion,
      w.cod_end,
      t.tipo_union,
      e.porcentaje
    FROM dodom_especificacion_porcentaje_end e
    LEFT JOIN gstpr_wm_end w ON w.id_end = e.id_end
    LEFT JOIN gstpr_wm_uniones_especificacion p ON p.id_especificacion = e.id_especificacion
    LEFT JOIN gstpr_iso_tipo_union t ON t.id_tipo_union = e.id_tipo_union
    LEFT JOIN gstpr_wm_ubicacion b ON b.id_ubicacion = e.id_ubicacion
		" & aux_where & "
  ),
  
  -- Uniones liberadas por isométrico y combinación
  -- Uniones liberadas agrupadas para evitar duplicados
j_agrupado AS (
  SELECT 
    l.linea,
    i.cod_isometrico,
    i.id_isometrico,
		CONCAT_WS(\'_\', IFNULL(g.cod_especificacion,\'0\'), IFNULL(r.id_end,\'0\'), IFNULL(g.tipo_union,\'0\'), IFNULL(g.zona_trabajo,\'0\')) AS combinacion,
    CONCAT_WS(\'_\', IFNULL(g.cod_especificacion,\'0\'), IFNULL(g.tipo_union,\'0\'), IFNULL(g.zona_trabajo,\'0\')) AS comb_sin_end,
    r.id_end,
    l.id_linea,
		COUNT(DISTINCT u.id_union) AS total_uniones,
   COUNT(DISTINCT IF(r.liberado = 1, u.id_union, IF(NOT ISNULL(ri.id_end_remesa), 1,NULL))) AS liberada
  FROM gstpr_wm_uniones u
  LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
  LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_end_requeridos r ON r.id_union = u.id_union AND r.f_eliminar IS NULL 
  LEFT JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = r.id_end_requerido AND ri.f_eliminar IS NULL 
  LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = @id_asunto
  WHERE u.f_anular IS NULL AND u.f_eliminar IS NULL AND i.id_asunto = @id_asunto " & aux_join_j & "
  GROUP BY " & where_id_isometrico_u & ", r.id_union, r.id_end, combinacion
), 
  -- Solo combinaciones relevantes
  g_filtrado AS (
    SELECT g.* FROM g WHERE g.comb_sin_end IN (SELECT DISTINCT comb_sin_end FROM j_agrupado) 
  )

  SELECT 
    " & select_id_isometrico & ",
    j.linea,
    j.cod_isometrico,
    j.combinacion AS comb_sistema,
    gf.combinacion AS comb_definida,
    j.comb_sin_end,
    gf.cod_especificacion,
    gf.cod_ubicacion,
		gf.tipo_union,
    u.tipo_union as id_tipo_union,
    gf.cod_end,
    COALESCE(u.cuenta, 0) AS total,
    gf.porcentaje,
    CEIL(COALESCE(u.cuenta, 0) * gf.porcentaje / 100) AS requeridos,
    LEAST(COALESCE(SUM(j.liberada), 0), COALESCE(u.cuenta, 0)) AS liberada,
    IF(
      CEIL(COALESCE(u.cuenta, 0) * gf.porcentaje / 100) <= LEAST(COALESCE(SUM(j.liberada), 0), COALESCE(u.cuenta, 0)),
      1,
      IF(ISNULL(gf.combinacion), 1, 0)
    ) AS comb_lib,
		gf.combinacion_agrupada
FROM g_filtrado gf
  LEFT JOIN j_agrupado as j ON j.combinacion = gf.combinacion OR (j.id_end IS NULL AND j.comb_sin_end = gf.comb_sin_end) 
  -- LEFT JOIN j_agrupado as j ON gf.combinacion = j.combinacion OR (gf.id_end IS NULL AND gf.comb_sin_end = j.comb_sin_end AND j.id_end IS NULL)
LEFT JOIN u ON " & join_j & "=" & select_id_isometrico & " AND u.comb_sin_end = j.comb_sin_end
  GROUP BY gf.combinacion, " & select_id_isometrico & ", gf.cod_end
  " & where_id_isometrico & " ORDER BY " & select_id_isometrico & ", gf.cod_ubicacion, gf.cod_especificacion, gf.tipo_union, gf.cod_end"

        Return return_consulta
    End Function
    Public Function consulta_cuenta_de_uniones(id_asunto As Integer) As String
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim and_ubicacion As String = ""
        ' The zone filter is applied both inside the CTE and again in the outer WHERE.
        If Me.taller_campo <> -1 Then
            and_ubicacion = " AND g.zona_trabajo = " & Me.taller_campo
        End If
        Dim group_by As String = " g.id_isometrico, comb_sin_end "
        If Me.linea <> -1 Then
            group_by = " gi.linea, comb_sin_end "
        End If
        Dim return_consulta = "WITH g AS (
    SELECT 
	  u.id_isometrico,
      g.id_union,
      g.tipo_union,
      tu.cuenta_soldadas,
      tu.cuenta_roscadas,
      tu.cuenta_soportes,
      GREATEST(
        IFNULL(p.fecha_soldado, \'0000-00-00\'),
        IFNULL(p.fecha_punteado, \'0000-00-00\'),
        IFNULL(p.fecha_embridado, \'0000-00-00\'),
        IFNULL(p.fecha_armado, \'0000-00-00\'),
        IFNULL(p.fecha_apriete, \'0000-00-00\')
      ) AS ult_f_trabajo,
      CONCAT_WS(\'_\', IFNULL(g.cod_especificacion,\'0\'), IFNULL(g.tipo_union,\'0\'), IFNULL(g.zona_trabajo,\'0\')) AS comb_sin_end,
			g.zona_trabajo,
      IF(ISNULL(p.fecha_soldado), 0, 1) as fabricada  
    FROM gstpr_wm_uniones as u
	INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g on g.id_union=u.id_union AND g.f_eliminar IS NULL
    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
    LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = g.id_union AND p.f_eliminar IS NULL
    WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & and_ubicacion & " 
  )
  SELECT 
    g.id_isometrico,
    COUNT(DISTINCT g.id_union) AS cuenta_uniones,
    COUNT(DISTINCT IF(g.cuenta_soldadas = 1, g.id_union, NULL)) AS soldadas,
    COUNT(DISTINCT IF(g.cuenta_roscadas = 1, g.id_union, NULL)) AS roscadas_bridadas,
    COUNT(DISTINCT IF(g.cuenta_soportes = 1, g.id_union, NULL)) AS soportes,
    MAX(MAX(g.ult_f_trabajo)) over (PARTITION BY gi.linea) AS ult_f_trabajo,
    gi.linea as id_linea,
		g.comb_sin_end,
		SUM(g.fabricada) as fabricada
  FROM g 
  LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = g.id_isometrico AND gi.f_eliminar IS NULL
  WHERE g.id_union IS NOT NULL " & and_ubicacion & " AND g.id_isometrico IN (
    SELECT id_isometrico FROM gstpr_wm_isometricos WHERE id_asunto = @id_asunto
  )
  GROUP BY " & group_by & ""

        Return return_consulta
    End Function
    ''' <summary>
    ''' Maps each isometric of the matter to its unit code and line. In line mode it groups by line,
    ''' so each line appears once.
    ''' </summary>
    Public Function consulta_isometrico_unidad(id_asunto As Integer) As String
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim group_by As String = ""
        If Me.linea <> -1 Then
            group_by = " GROUP BY l.id_linea "
        End If
        Dim where_consulta_estado_isometrico As String = "
  SELECT 
    i.id_isometrico,
    i.cod_isometrico,
    u.cod_unidad,
    l.id_linea,
    l.linea
  FROM gstpr_wm_isometricos i
  LEFT JOIN DodoM_norravex_contrato_unidad c ON c.id_contrato_unidad = i.id_contrato_unidad
  LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = c.id_unidad
  LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
  LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = @id_asunto
  WHERE i.id_asunto = @id_asunto AND i.f_eliminar IS NULL " & group_by & ""
        Return where_consulta_estado_isometrico
    End Function

    ''' <summary>
    ''' Builds a pivot of this specification's percentages: one row per location and union type, and
    ''' one column per END code configured for the specification. In the VB literal, a doubled ""
    ''' becomes a single " in the SQL. That character quotes the END codes and column aliases inside
    ''' the generated SELECT.
    ''' </summary>
    Public Function consulta_datos_especificacion(id_especificacion As Integer) As String
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim where_ubicacion As String = ""
        ' The same taller_campo code as the other queries limits the rows to one location, or to
        ' all locations when it is -1.
        If Me.taller_campo <> -1 Then
            where_ubicacion = " AND e.id_ubicacion = " & Me.taller_campo
        End If
        Dim text_consulta = "SET @sql =NULL;
SET @id_especificacion=" & id_especificacion & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.cod_end = ""', a.cod_end, '"" THEN b.porcentaje ELSE NULL END) AS ""', a.cod_end, '""' )) 

INTO @sql
FROM
	( SELECT DISTINCT w.cod_end FROM gstpr_wm_end as w LEFT JOIN dodom_especificacion_porcentaje_end as e on e.id_end=w.id_end WHERE e.id_especificacion=@id_especificacion) AS a;

	SET @sql = CONCAT( 'SELECT b.cod_ubicacion, b.tipo_union, ',@sql, ' FROM ( SELECT e.id_end, b.cod_ubicacion, p.cod_especificacion, w.cod_end, t.tipo_union, e.porcentaje
FROM dodom_especificacion_porcentaje_end as e 
LEFT JOIN gstpr_wm_end as w on w.id_end=e.id_end
LEFT JOIN gstpr_wm_uniones_especificacion as p on p.id_especificacion=e.id_especificacion
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=e.id_tipo_union
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion=e.id_ubicacion WHERE e.f_eliminar IS NULL AND e.id_especificacion = @id_especificacion " & where_ubicacion & ") as b GROUP BY b.cod_ubicacion, b.tipo_union ');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        Return text_consulta
    End Function
    ''' <summary>
    ''' Double-click on the search box. Text containing "(" is treated as a chosen isometric. The
    ''' method looks up that isometric's unit and highlights the matching unit button with Tag = 1
    ''' and PaleGreen, resetting the others. It doesn't rebuild the grid; the next WS/FW or
    ''' ISO/LINEA click picks up the marked unit.
    ''' </summary>
    Private Sub buscar_area_isometrico(sender As Object, e As EventArgs)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tb_area_iso As New TextBox
        tb_area_iso = sender
        If tb_area_iso.Text.Contains("(") Then
            Dim id_iso As Integer = this.id_dato(tb_area_iso.Text)
            ' Integer.Parse throws if the lookup returns non-numeric text.
            Dim id_contrato_unidad As Integer = Integer.Parse(this.Consulta_string("SELECT id_contrato_unidad FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_iso & ";", "id_contrato_unidad"))
            Dim bt_cual As New Button

            Dim bt_area_iso As New Button
            For Each bt_area_iso In this.ObtenerControles(Of Button)(gb_unidad_contrato)
                If this.id_dato(bt_area_iso.Text) = id_contrato_unidad Then
                    bt_area_iso.Tag = 1
                    bt_area_iso.BackColor = Color.PaleGreen
                Else
                    bt_area_iso.Tag = 0
                    bt_area_iso.BackColor = SystemColors.Control
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' A five-column row: the filter box spans the first four columns, and the clear button sits in
    ''' the last one. The grid is filtered on every keystroke.
    ''' </summary>
    Public Function tlp_filtrar_isometrico() As TableLayoutPanel
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim filtrar_tlp As New TableLayoutPanel
        filtrar_tlp = this_tlp.crear_tlp(5, 1, "tlp_filtrar_isometrico", 0)
        Dim tb_iso As New TextBox
        tb_iso = this.crear_cuadro_herramienta(2, "tb_filtro", "", 1, 1)
        AddHandler tb_iso.TextChanged, AddressOf evento_filtrar_isometricos

        Dim bt_limpiar As New Button
        bt_limpiar = this.crear_cuadro_herramienta(5, "bt_limpiar", "", "Limpia el cuadro de texto", 1)
        bt_limpiar.BackgroundImage = My.Resources.limpiar
        bt_limpiar.BackgroundImageLayout = ImageLayout.Zoom
        bt_limpiar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_limpiar.Click, AddressOf limpiar_textbox
        filtrar_tlp.Controls.Add(tb_iso, 0, 0)
        filtrar_tlp.SetColumnSpan(tb_iso, 4)
        filtrar_tlp.Controls.Add(bt_limpiar, 4, 0)
        Return filtrar_tlp
    End Function
    ''' <summary>
    ''' Finds the main grid by name and filters its rows in place, without querying again.
    ''' </summary>
    Private Sub evento_filtrar_isometricos(sender As Object, e As EventArgs)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tb_iso As New TextBox
        tb_iso = sender
        Dim dtg_iso As New DataGridView
        For Each c In this.ObtenerControles(Of DataGridView)(gb_listado_isometricos)
            If c.Name = "dtg_listado_isometricos" Then
                dtg_iso = c
            End If
        Next
        Dim bs As New BindingSource
        ' Requires the grid's DataSource to be a BindingSource; any other source makes this
        ' assignment throw InvalidCastException.
        bs = dtg_iso.DataSource
        ' Empty text removes the filter, so every row shows again.
        If tb_iso.TextLength = 0 Then
            bs.RemoveFilter()
            Exit Sub
        End If
        ' Isometric mode matches anywhere in the isometric code, line mode anywhere in the line
        ' code.
        If Me.linea = -1 Then
            bs.Filter = "cod_isometrico LIKE '%" & escapar_filtro(tb_iso.Text) & "%'"
        Else
            bs.Filter = "linea LIKE '%" & escapar_filtro(tb_iso.Text) & "%'"
        End If
    End Sub
    ''' <summary>
    ''' Escapes text for a BindingSource/DataView filter expression. A quote is doubled, and [, ], *
    ''' and % are wrapped in brackets so they match literally. For example, "a%b'" becomes
    ''' "a[%]b''".
    ''' </summary>
    Private Function escapar_filtro(texto As String) As String
        Dim resultado As New System.Text.StringBuilder
        For Each ch As Char In texto
            Select Case ch
                Case "'"c
                    resultado.Append("''")
                Case "["c, "]"c, "*"c, "%"c
                    resultado.Append("[" & ch & "]")
                Case Else
                    resultado.Append(ch)
            End Select
        Next
        Return resultado.ToString()
    End Function
    ''' <summary>
    ''' Finds the sibling box named "tb_filtro". Resetting its text raises TextChanged with empty
    ''' text, which removes the grid filter.
    ''' </summary>
    Private Sub limpiar_textbox(sender As Object, e As EventArgs)
        Dim this_funciones As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bt As New Button
        bt = sender
        Dim tb As New TextBox
        For Each t In this_funciones.ObtenerControles(Of TextBox)(bt.Parent)
            If t.Name = "tb_filtro" Then
                tb = t
            End If
        Next
        tb.ResetText()
        tb.Focus()
    End Sub
    ''' <summary>
    ''' Three location buttons. variable_taller_campo maps them by their text: "WS" gives 1, "FW"
    ''' gives 2, and the blank button gives -1. Handlers run in the order attached, so the
    ''' single-selection helper runs before the grid is rebuilt.
    ''' </summary>
    Public Function tlp_seleccionar_taller_campo() As TableLayoutPanel
        Dim this_funciones As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_seleccionar As New TableLayoutPanel
        tlp_seleccionar = this_tlp.crear_tlp(3, 1, "tlp_taller_campo", 0)
        Dim bt_todos As New Button
        bt_todos = this_funciones.crear_cuadro_herramienta(5, "bt_todos", "", 0, 1)
        AddHandler bt_todos.Click, AddressOf this_funciones.seleccionar_boton_unico_groupbox
        AddHandler bt_todos.Click, AddressOf variable_taller_campo
        Dim bt_taller As New Button
        bt_taller = this_funciones.crear_cuadro_herramienta(5, "bt_taller", "WS", 0, 1)
        AddHandler bt_taller.Click, AddressOf this_funciones.seleccionar_boton_unico_groupbox
        AddHandler bt_taller.Click, AddressOf variable_taller_campo
        Dim bt_campo As New Button
        bt_campo = this_funciones.crear_cuadro_herramienta(5, "bt_campo", "FW", 0, 1)
        AddHandler bt_campo.Click, AddressOf this_funciones.seleccionar_boton_unico_groupbox
        AddHandler bt_campo.Click, AddressOf variable_taller_campo
        ' FW starts highlighted with Tag = 1 to match the default taller_campo = 2.
        bt_campo.Tag = 1
        bt_campo.BackColor = Color.PaleGreen
        tlp_seleccionar.Controls.Add(bt_todos, 0, 0)
        tlp_seleccionar.Controls.Add(bt_taller, 1, 0)
        tlp_seleccionar.Controls.Add(bt_campo, 2, 0)
        Return tlp_seleccionar
    End Function
    ''' <summary>
    ''' Sets taller_campo from the clicked button's text, then rebuilds the main grid for the unit
    ''' button marked with Tag = 1. If no unit is marked, cont_unidad stays -1 and all units are
    ''' listed.
    ''' </summary>
    Private Sub variable_taller_campo(sender As Object, e As EventArgs)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bt_taller_campo As New Button
        bt_taller_campo = sender
        If bt_taller_campo.Text = "WS" Then
            Me.taller_campo = 1
        ElseIf bt_taller_campo.Text = "FW" Then
            Me.taller_campo = 2
        Else
            Me.taller_campo = -1
        End If
        Dim tlp_unidad As New TableLayoutPanel
        Dim cont_unidad As Integer = -1
        ' Only the panel named "tlp_unidad" is searched for the marked unit button.
        For Each c In this.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato)
            If c.Name = "tlp_unidad" Then
                tlp_unidad = c
                Exit For
            End If
        Next
        For Each bt As Button In this.ObtenerControles(Of Button)(tlp_unidad)
            Dim bt_cont_unidad As New Button
            If bt.Tag = 1 Then
                bt_cont_unidad = bt
                cont_unidad = this.id_dato(bt_cont_unidad.Text)
                Exit For

            End If
        Next
        Dim dtg_iso As New DataGridView
        dtg_iso = dtg_estado_isometricos(cont_unidad)
        Me.gb_listado_isometricos.Controls.Add(dtg_iso)
    End Sub
    Public Function tlp_seleccionar_iso_linea() As TableLayoutPanel
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_seleccionar As New TableLayoutPanel
        tlp_seleccionar = this_tlp.crear_tlp(2, 1, "tlp_iso_linea", 0)
        Dim bt_isometrico As New Button
        bt_isometrico = this.crear_cuadro_herramienta(5, "bt_iso", "ISO", 0, 1)
        AddHandler bt_isometrico.Click, AddressOf this.seleccionar_boton_unico_groupbox
        AddHandler bt_isometrico.Click, AddressOf variable_iso_linea
        Dim bt_linea As New Button
        bt_linea = this.crear_cuadro_herramienta(5, "bt_linea", "LINEA", 0, 1)
        AddHandler bt_linea.Click, AddressOf this.seleccionar_boton_unico_groupbox
        AddHandler bt_linea.Click, AddressOf variable_iso_linea
        tlp_seleccionar.Controls.Add(bt_isometrico, 0, 0)
        tlp_seleccionar.Controls.Add(bt_linea, 1, 0)
        Return tlp_seleccionar
    End Function
    ''' <summary>
    ''' Switches between isometric mode (-1) and line mode (1), then rebuilds the main grid for the
    ''' marked unit, the same way variable_taller_campo does. Any other button text leaves linea
    ''' unchanged but still rebuilds the grid.
    ''' </summary>
    Private Sub variable_iso_linea(sender As Object, e As EventArgs)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim this_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bt_iso_linea As New Button
        bt_iso_linea = sender
        If bt_iso_linea.Text = "ISO" Then
            Me.linea = -1
        ElseIf bt_iso_linea.Text = "LINEA" Then
            Me.linea = 1
        End If
        Dim tlp_unidad As New TableLayoutPanel
        Dim cont_unidad As Integer = -1
        For Each c In this.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato)
            If c.Name = "tlp_unidad" Then
                tlp_unidad = c
                Exit For
            End If
        Next
        For Each bt As Button In this.ObtenerControles(Of Button)(tlp_unidad)
            Dim bt_cont_unidad As New Button
            If bt.Tag = 1 Then
                bt_cont_unidad = bt
                cont_unidad = this.id_dato(bt_cont_unidad.Text)
                Exit For

            End If
        Next
        Dim dtg_iso As New DataGridView
        dtg_iso = dtg_estado_isometricos(cont_unidad)
        Me.gb_listado_isometricos.Controls.Add(dtg_iso)
    End Sub

    ''' <summary>
    ''' Wires the unit buttons inside the panel tagged "BTT"; if several panels carry that tag, the
    ''' last one found is used. For gb_unidad_contrato each button gets three click handlers, which
    ''' run in the order attached: single-selection marking, then
    ''' crear_desmarcar_botones_unidad_y_linea, then the grid rebuild for that unit.
    ''' </summary>
    Public Function agregar_eventos_button_btt(gb As GroupBox)
        Dim this As Funciones = New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_btt As New TableLayoutPanel
        For Each c In this.ObtenerControles(Of TableLayoutPanel)(gb)
            If c.Tag = "BTT" Then
                tlp_btt = c
            End If
        Next
        Select Case gb.Name
            Case "gb_unidad_contrato"
                For Each c In this.ObtenerControles(Of Button)(tlp_btt)
                    Dim bt As New Button
                    bt = c
                    AddHandler bt.Click, AddressOf this.seleccionar_boton_unico_groupbox
                    AddHandler bt.Click, AddressOf this.crear_desmarcar_botones_unidad_y_linea
                    AddHandler bt.Click, AddressOf evento_dtg_estado_isometrico
                Next
        End Select
    End Function
End Class
