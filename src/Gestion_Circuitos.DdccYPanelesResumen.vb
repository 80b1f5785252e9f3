' Manages the blind discs (DDCC) of a circuit and builds the two summary tabs of the form. To add
' a disc, the code takes a prefix from the selected union's type and a code from the code box. It
' checks that no live disc in the circuit already has that code, inserts the disc row and then
' links it to the union through DodoM_circuitos_ddcc_datos. Removing a disc is a soft delete that
' stamps f_eliminar. The summary panels create value labels named "kpi_" plus a key and register
' them in _kpis, so that FijarKpi can later update any metric by key alone. The progress bars keep
' their percentages in an AvanceBarra stored in Tag and draw them in their Paint handler.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Text

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Height in pixels of every metric row and of each row of the inch grid.
    ''' </summary>
    Private Const AltoFilaMetrica As Single = 20
    ''' <summary>
    ''' Height of the row that holds a progress block: a 14 px caption plus two painted lanes.
    ''' </summary>
    Private Const AltoFilaAvance As Single = 54

    ''' <summary>
    ''' Returns "TB" for union types 10, 13 and 31, "PB" when the union's type has cuenta_soldadas =
    ''' 1, and "" otherwise. It also returns "" when there is no Funciones, the id is not positive,
    ''' or no live union is found. The tipo_union test comes first, so a type 13 union whose type
    ''' counts welds still gets "TB".
    ''' </summary>
    Private Function PrefijoDdccParaUnion(fn As Funciones, idUnion As Integer) As String
        If fn Is Nothing OrElse idUnion <= 0 Then Return ""
        ' The FROM fragment from CircuitoDetalleConsultas.SqlFromUniones must define the aliases
        ' u, g and tu that this SELECT and WHERE use.
        Dim sql As String =
            "SELECT CASE " &
            "WHEN g.tipo_union IN (10,13,31) THEN 'TB' " &
            "WHEN IFNULL(tu.cuenta_soldadas, 0) = 1 THEN 'PB' " &
            "ELSE '' END AS pref " &
            CircuitoDetalleConsultas.SqlFromUniones(_asunto) &
            "WHERE u.f_eliminar IS NULL AND u.id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & " LIMIT 1"
        ' A null query result becomes "", and the result is trimmed and upper-cased so callers can
        ' compare it with literal prefixes.
        Return If(fn.Consulta_string(sql, "pref"), "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Gives the next free number for a prefix: the largest numeric suffix among the circuit's live
    ''' codes that are the prefix followed only by digits, plus one. For example, with prefix "TB"
    ''' and codes TB1, TB7, TBX and PB9, only TB1 and TB7 match the REGEXP, their suffixes are 1 and
    ''' 7, and the result is 8. An empty prefix or an invalid input returns 1 without querying.
    ''' </summary>
    Private Shared Function SiguienteOrdinalDdcc(fn As Funciones, idCircuito As Integer, prefijo As String) As Integer
        If fn Is Nothing OrElse idCircuito <= 0 OrElse prefijo = "" Then Return 1
        Dim pre As String = prefijo.Replace("'", "''")
        ' SQL SUBSTRING is 1-based, so the suffix starts at the prefix length plus one.
        Dim largo As String = pre.Length.ToString(CultureInfo.InvariantCulture)
        Dim sql As String =
            "SELECT IFNULL(MAX(CAST(SUBSTRING(c.cod_circ_ddcc, " & largo & " + 1) AS UNSIGNED)), 0) + 1 AS n " &
            "FROM DodoM_circuitos_ddcc AS c " &
            "WHERE c.f_eliminar IS NULL AND c.id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture) &
            " AND c.cod_circ_ddcc REGEXP '^" & pre & "[0-9]+$'"
        Dim n As Integer
        ' When there are no matching codes, IFNULL turns the maximum into 0, which gives 1. An
        ' unparsable or non-positive answer also falls back to 1.
        If Integer.TryParse(fn.Consulta_string(sql, "n"), NumberStyles.Integer, CultureInfo.InvariantCulture, n) AndAlso n > 0 Then
            Return n
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Click handler that creates a disc for the active circuit and links it to the union chosen in
    ''' _selUnionesDdcc. Each precondition (a circuit, a union and a non-empty code) stops the
    ''' process with a message before anything is written.
    ''' </summary>
    Private Sub AlAnadirDdcc(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then
            MsgBox("Seleccione un circuito. Proceso cancelado.", MsgBoxStyle.Information)
            Return
        End If
        Dim uni As SelectorLista.Item = If(_selUnionesDdcc Is Nothing, Nothing, _selUnionesDdcc.Seleccion)
        If uni Is Nothing OrElse uni.Id <= 0 Then
            MsgBox("Seleccione la union a la que va el disco.", MsgBoxStyle.Information)
            Return
        End If
        ' The code is read from _tbCodDdcc only after this call runs; an empty box afterwards
        ' cancels the add.
        ProponerCodigoDdccDesdeUnionSeleccionada()
        Dim codigo As String = If(_tbCodDdcc Is Nothing, "", _tbCodDdcc.Text.Trim())
        If codigo.Length = 0 Then
            MsgBox("No se pudo proponer el codigo del disco para esa union.", MsgBoxStyle.Information)
            Return
        End If
        ' The duplicate check covers only live discs of this circuit, so a code whose disc was
        ' soft-deleted, or a code used in another circuit, can be inserted again.
        If fn.existe_valor_en_tabla("SELECT id_circ_ddcc FROM DodoM_circuitos_ddcc WHERE f_eliminar IS NULL AND cod_circ_ddcc = '" & codigo.Replace("'", "''") & "' AND id_circuito = " & idCircuito & ";") Then
            MsgBox("Ese disco ya existe en el circuito. Proceso cancelado.", MsgBoxStyle.Exclamation)
            Return
        End If
        Dim ht As New Hashtable From {
            {"cod_circ_ddcc", codigo},
            {"id_circuito", idCircuito},
            {"e_crear", _auth_id},
            {"f_crear", Now()}
        }
        ' insert_multiple_tabla returns the new id here; zero or less is treated as a failed
        ' insert.
        Dim idNuevo As Integer = fn.insert_multiple_tabla(New List(Of Hashtable) From {ht}, "DodoM_circuitos_ddcc")
        If idNuevo <= 0 Then
            MsgBox("No se pudo crear el disco. Revise los datos.", MsgBoxStyle.Exclamation)
            Return
        End If
        ' A failed link does not undo the insert: the disc stays, the user is warned, and the tab
        ' is still refreshed.
        If Not VincularDdccAUnion(fn, idNuevo, uni.Id) Then
            MsgBox("Disco creado (" & codigo & ") pero no se pudo vincular a la union.", MsgBoxStyle.Exclamation)
        End If
        RefrescarPestanaDdcc(idCircuito)
    End Sub

    ''' <summary>
    ''' Click handler that soft-deletes the disc selected in _selDdccCircuito after a Yes/No
    ''' confirmation, stamping the deletion date and the user.
    ''' </summary>
    Private Sub AlQuitarDdcc(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then
            MsgBox("Seleccione un circuito. Proceso cancelado.", MsgBoxStyle.Information)
            Return
        End If
        Dim dd As SelectorLista.Item = If(_selDdccCircuito Is Nothing, Nothing, _selDdccCircuito.Seleccion)
        If dd Is Nothing OrElse dd.Id <= 0 Then
            MsgBox("Seleccione el disco que quiere quitar.", MsgBoxStyle.Information)
            Return
        End If
        If MsgBox("Eliminar el disco """ & dd.Cod & """?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
        ' The condition f_eliminar IS NULL makes a repeated delete a no-op, and concatenating ""
        ' turns a Nothing user id into an empty string before quote escaping.
        fn.ejecutar_update("UPDATE DodoM_circuitos_ddcc SET f_eliminar = Now(), e_eliminar = '" & (_auth_id & "").Replace("'", "''") & "' WHERE f_eliminar IS NULL AND id_circ_ddcc = " & dd.Id & ";")
        RefrescarPestanaDdcc(idCircuito)
    End Sub

    ''' <summary>
    ''' The Vincular button only shows a notice, because linking happens inside AlAnadirDdcc.
    ''' </summary>
    Private Sub AlVincularDdcc(sender As Object, e As EventArgs)
        MsgBox("El vinculo se hace al Anadir el disco. El boton Vincular esta desactivado.", MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Links a disc to a union and returns True when the write reports a positive result. If the
    ''' disc already has a live data row, that row is rewritten through its id_ddcc_datos key with
    ''' the new union; otherwise a new data row is inserted. Missing or non-positive inputs return
    ''' False at once.
    ''' </summary>
    Private Function VincularDdccAUnion(fn As Funciones, idCircDdcc As Integer, idUnion As Integer) As Boolean
        If fn Is Nothing OrElse idCircDdcc <= 0 OrElse idUnion <= 0 Then Return False
        If fn.existe_valor_en_tabla("SELECT id_ddcc_datos FROM DodoM_circuitos_ddcc_datos WHERE f_eliminar IS NULL AND id_circ_ddcc = " & idCircDdcc.ToString(CultureInfo.InvariantCulture) & ";") Then
            ' The same query is run twice, first to test existence and then to read the id;
            ' Integer.Parse throws if the returned text is not an integer.
            Dim idDdccDatos As Integer = Integer.Parse(fn.Consulta_string("SELECT id_ddcc_datos FROM DodoM_circuitos_ddcc_datos WHERE f_eliminar IS NULL AND id_circ_ddcc = " & idCircDdcc.ToString(CultureInfo.InvariantCulture) & ";", "id_ddcc_datos"), CultureInfo.InvariantCulture)
            Dim ht_upd As New Hashtable From {
                {"id_ddcc_datos", idDdccDatos},
                {"id_union", idUnion},
                {"e_crear", _auth_id},
                {"f_crear", Now()}
            }
            ' The Hashtable carries the key column id_ddcc_datos, which is passed again as the key
            ' name so the existing row is targeted.
            Return fn.update_insert_select_multiple_tabla(New List(Of Hashtable) From {ht_upd}, "DodoM_circuitos_ddcc_datos", "id_ddcc_datos") > 0
        End If
        Dim ht_new As New Hashtable From {
            {"id_circ_ddcc", idCircDdcc},
            {"id_union", idUnion},
            {"e_crear", _auth_id},
            {"f_crear", Now()}
        }
        Return fn.insert_multiple_tabla(New List(Of Hashtable) From {ht_new}, "DodoM_circuitos_ddcc_datos") > 0
    End Function

    ''' <summary>
    ''' Adds the global and per-circuit panels to their tab pages; the _kpis entries exist only
    ''' after this has run.
    ''' </summary>
    Private Sub ConstruirPanelesResumen()
        tp_resumen_global.Controls.Add(CrearPanelResumenGlobal())
        tp_resumen_circuito.Controls.Add(CrearPanelResumenCircuito())
    End Sub

    ''' <summary>
    ''' Seven rows: four metrics, the inch grid, the progress block and a final row that takes the
    ''' remaining height for the refresh button. The rows built by CrearRejillaMetricas are replaced
    ''' by index here.
    ''' </summary>
    Private Function CrearPanelResumenGlobal() As Control
        Dim tlp As TableLayoutPanel = CrearRejillaMetricas(7)
        ' The inch grid is four rows of 20 px, which is 80 px, so 86 leaves a small margin.
        tlp.RowStyles(4) = New RowStyle(SizeType.Absolute, 86)
        tlp.RowStyles(5) = New RowStyle(SizeType.Absolute, AltoFilaAvance)
        tlp.RowStyles(6) = New RowStyle(SizeType.Percent, 100)
        AnadirMetrica(tlp, 0, "g_total", "Circuitos", True)
        AnadirMetrica(tlp, 1, "g_faltas", "Con faltas abiertas")
        AnadirMetrica(tlp, 2, "g_aceptados", "Aceptados cliente")
        AnadirMetrica(tlp, 3, "g_avanzados", "Soldadura >= 80%")
        AnadirBloquePulgadas(tlp, 4)
        AnadirBarraAvance(tlp, 5, "g_avance", _barraAvanceGlobal)
        Dim barraBotones As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = New Padding(0, 4, 0, 0)}
        Dim btRefrescar As Button = New Button() With {.Name = "bt_refrescar_resumen", .Text = "Actualizar", .Width = 80, .Height = 24, .Margin = New Padding(0)}
        ' The button reruns ActualizarResumenGlobal on demand.
        AddHandler btRefrescar.Click, Sub(s As Object, ev As EventArgs)
                                          ActualizarResumenGlobal()
                                      End Sub
        barraBotones.Controls.Add(btRefrescar)
        tlp.Controls.Add(barraBotones, 0, 6)
        tlp.SetColumnSpan(barraBotones, 2)
        Return tlp
    End Function

    ''' <summary>
    ''' Builds a 4×4 grid with a 34% label column and three 22% columns for total, field and
    ''' workshop. Row 0 holds the headers and rows 1 to 3 each register three keys in _kpis. The
    ''' grid spans both columns of the host row.
    ''' </summary>
    Private Sub AnadirBloquePulgadas(tlp As TableLayoutPanel, fila As Integer)
        Dim malla As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 4, .Margin = New Padding(0), .Padding = New Padding(0)}
        malla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))
        For c As Integer = 1 To 3
            malla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22))
        Next
        For f As Integer = 1 To 4
            malla.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaMetrica))
        Next
        malla.Controls.Add(CabeceraPulgadas("Pulgadas", ContentAlignment.MiddleLeft), 0, 0)
        malla.Controls.Add(CabeceraPulgadas("Total", ContentAlignment.MiddleRight), 1, 0)
        malla.Controls.Add(CabeceraPulgadas("Campo", ContentAlignment.MiddleRight), 2, 0)
        malla.Controls.Add(CabeceraPulgadas("Taller", ContentAlignment.MiddleRight), 3, 0)
        AnadirFilaPulgadas(malla, 1, "Totales", "g_pulg_total", "g_pulg_campo", "g_pulg_taller")
        AnadirFilaPulgadas(malla, 2, "Soldadas", "g_pulg_sold", "g_pulg_sold_campo", "g_pulg_sold_taller")
        AnadirFilaPulgadas(malla, 3, "Pendientes", "g_pulg_pdte", "g_pulg_pdte_campo", "g_pulg_pdte_taller")
        tlp.Controls.Add(malla, 0, fila)
        tlp.SetColumnSpan(malla, 2)
    End Sub

    Private Shared Function CabeceraPulgadas(texto As String, alineacion As ContentAlignment) As Label
        Return New Label() With {.Text = texto, .Dock = DockStyle.Fill, .Margin = New Padding(0), .TextAlign = alineacion,
            .AutoEllipsis = True, .Font = New Font("Tahoma", 7.5F, FontStyle.Italic), .ForeColor = ColorHint}
    End Function

    ''' <summary>
    ''' Places the row label in column 0 and one value label per key in the following columns, in
    ''' the order the keys are given. Each value label starts as "—".
    ''' </summary>
    Private Sub AnadirFilaPulgadas(m As TableLayoutPanel, fila As Integer, rotulo As String, ParamArray claves() As String)
        m.Controls.Add(New Label() With {.Text = rotulo, .Dock = DockStyle.Fill, .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True, .Font = New Font("Tahoma", 8.25F), .ForeColor = ColorRotulo}, 0, fila)
        Dim col As Integer = 1
        For Each clave As String In claves
            Dim v As Label = New Label() With {.Name = "kpi_" & clave, .Text = "—", .Dock = DockStyle.Fill, .Margin = New Padding(0),
                .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Tahoma", 8.25F), .AutoEllipsis = True}
            m.Controls.Add(v, col, fila)
            ' The indexer overwrites any earlier label registered under the same key, so FijarKpi
            ' always reaches the most recently built one.
            _kpis(clave) = v
            col += 1
        Next
    End Sub

    ''' <summary>
    ''' Per-circuit summary: five bands of four cells built by CrearBanda, followed by the remaining
    ''' metrics grid. The table auto-sizes and docks to the top inside a scrolling panel, so content
    ''' taller than the tab can be scrolled. The date cells are given Nothing as their destination,
    ''' while the other cells receive one.
    ''' </summary>
    Private Function CrearPanelResumenCircuito() As Control
        Dim tlp As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .ColumnCount = 1, .RowCount = 6,
            .Margin = New Padding(0), .Padding = New Padding(4, 3, 4, 3),
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' ROW 0: Alcance
        tlp.Controls.Add(CrearBanda("Alcance", New Celda() {
                         New Celda("c_isometricos", "Isométricos", DestinoTarjeta.ParaModo(ModoGrid.Isometricos)),
                         New Celda("c_spools", "Spools", DestinoTarjeta.ParaModo(ModoGrid.Spools)),
                         New Celda("c_uniones", "Uniones", UnionesCon(CircuitoDetalleConsultas.FiltroUniones.Todas())),
                         New Celda("c_fabricadas", "Fabricadas", UnionesCon(CircuitoDetalleConsultas.FiltroUniones.Fabricadas()))}), 0, 0)

        ' ROW 1: Uniones por tipo (4 cols)
        tlp.Controls.Add(CrearBanda("Uniones por tipo", New Celda() {
                         New Celda("c_tu_soldada", "Soldadas", UnionesDelGrupo("SOLDADA")),
                         New Celda("c_tu_soporte", "Soportes", UnionesDelGrupo("SOPORTE")),
                         New Celda("c_tu_roscada", "Roscadas", UnionesDelGrupo("ROSCADA")),
                         New Celda("c_tu_bridada", "Bridadas", UnionesDelGrupo("BRIDADA"))}), 0, 1)

        ' ROW 2: END requeridos (4 cols)
        tlp.Controls.Add(CrearBanda("END requeridos", New Celda() {
                         New Celda("c_end_req", "Total", UnionesCon(CircuitoDetalleConsultas.FiltroUniones.ConEnd())),
                         New Celda("c_end_ok", "Ejecutados", UnionesEnEstado(3)),
                         New Celda("c_end_remesa", "En remesa", UnionesEnEstado(2)),
                         New Celda("c_end_pdte", "Sin enviar", UnionesEnEstado(1))}), 0, 2)

        ' ROW 3: Material (4 cols)
        tlp.Controls.Add(CrearBanda("Material del circuito", New Celda() {
                         New Celda("c_mat_total", "Referencias", DestinoTarjeta.ParaMateriales(Nothing)),
                         New Celda("c_mat_ok", "Suministradas", DestinoTarjeta.ParaMateriales("completo")),
                         New Celda("c_mat_parcial", "A medias", DestinoTarjeta.ParaMateriales("parcial")),
                         New Celda("c_mat_pdte", "Sin servir", DestinoTarjeta.ParaMateriales("pendiente"))}), 0, 3)

        ' ROW 4: Fechas (4 cols)
        tlp.Controls.Add(CrearBanda("Fechas cubiertas", New Celda() {
                         New Celda("c_fec_produccion", "Producción", Nothing),
                         New Celda("c_fec_calidad", "Calidad", Nothing),
                         New Celda("c_fec_cliente", "Cliente", Nothing),
                         New Celda("c_fec_entrega", "Entrega", Nothing)}), 0, 4)

        ' ROW 5: Resto (DDCC, Faltas, Pulgadas, Etapa, Avance)
        tlp.Controls.Add(CrearRestoMetricasCircuito(), 0, 5)

        ' The AutoScroll wrapper is what the tab receives; the auto-sized table inside it sets the
        ' scroll height.
        Dim panel As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Margin = New Padding(0)}
        panel.Controls.Add(tlp)
        Return panel
    End Function

    ''' <summary>
    ''' Five-row grid for disc count, open faults, inches, last stage and progress. It auto-sizes so
    ''' it fits as row 5 of the auto-sized circuit table.
    ''' </summary>
    Private Function CrearRestoMetricasCircuito() As Control
        Dim tlp As TableLayoutPanel = CrearRejillaMetricas(5)
        tlp.Margin = New Padding(0, 6, 0, 0)
        tlp.Padding = New Padding(0)
        tlp.AutoSize = True
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' The last row is enlarged to hold the two-lane progress block.
        tlp.RowStyles(4) = New RowStyle(SizeType.Absolute, AltoFilaAvance)
        AnadirMetrica(tlp, 0, "c_ddcc", "Discos ciegos")
        AnadirMetrica(tlp, 1, "c_faltas", "Faltas abiertas")
        AnadirMetrica(tlp, 2, "c_pulgadas", "Pulgadas sold./total")
        AnadirMetrica(tlp, 3, "c_etapa", "Ultima etapa / fecha")
        AnadirBarraAvance(tlp, 4, "c_avance", _barraAvanceCircuito)
        Return tlp
    End Function

    ''' <summary>
    ''' Two columns, for caption and value, and one fixed-height row per requested row. Callers
    ''' replace RowStyles by index afterwards, so every index they use must be below filas.
    ''' </summary>
    Private Shared Function CrearRejillaMetricas(filas As Integer) As TableLayoutPanel
        Dim tlp As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = filas, .Margin = New Padding(0), .Padding = New Padding(4, 3, 4, 3)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, AltoFilaAvance))
        For f As Integer = 1 To filas
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaMetrica))
        Next
        Return tlp
    End Function

    ''' <summary>
    ''' Registers the value label under clave so FijarKpi can update it. destacado makes the value
    ''' bold at 9 pt instead of regular at 8.25 pt.
    ''' </summary>
    Private Sub AnadirMetrica(tlp As TableLayoutPanel, fila As Integer, clave As String, titulo As String, Optional destacado As Boolean = False)
        Dim rotulo As Label = New Label() With {
            .Text = titulo, .Dock = DockStyle.Fill, .Margin = New Padding(0), .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Regular), .ForeColor = ColorRotulo, .AutoEllipsis = True}
        tlp.Controls.Add(rotulo, 0, fila)
        Dim valor As Label = New Label() With {
            .Name = "kpi_" & clave, .Text = "—", .Dock = DockStyle.Fill, .Margin = New Padding(0), .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", If(destacado, 9.0F, 8.25F), If(destacado, FontStyle.Bold, FontStyle.Regular)), .AutoEllipsis = True}
        tlp.Controls.Add(valor, 1, fila)
        _kpis(clave) = valor
    End Sub

    ''' <summary>
    ''' Builds a caption over a PanelAvance, assigns that panel to the caller's field through ByRef,
    ''' and registers the caption, not the bar, under clave. FijarKpi with that key therefore
    ''' changes the "Avance" caption text, while the bar itself is driven by FijarAvance.
    ''' </summary>
    Private Sub AnadirBarraAvance(tlp As TableLayoutPanel, fila As Integer, clave As String, ByRef barra As Panel)
        Dim bloque As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0, 4, 0, 0)}
        bloque.RowStyles.Add(New RowStyle(SizeType.Absolute, 14))
        bloque.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim rotulo As Label = New Label() With {
            .Name = "kpi_" & clave, .Text = "Avance", .Dock = DockStyle.Fill, .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 7.0F, FontStyle.Italic), .ForeColor = ColorHint}
        ' Tag starts with an empty AvanceBarra, which the Paint handler reads.
        barra = New PanelAvance() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 1, 0, 2), .Tag = New AvanceBarra()}
        AddHandler barra.Paint, AddressOf AlPintarBarraAvance
        bloque.Controls.Add(rotulo, 0, 0)
        bloque.Controls.Add(barra, 0, 1)
        tlp.Controls.Add(bloque, 0, fila)
        tlp.SetColumnSpan(bloque, 2)
        _kpis(clave) = rotulo
    End Sub

    ''' <summary>
    ''' Splits the client area into two stacked lanes, production above and quality below, separated
    ''' by one pixel. For example, a height of 25 gives alto = (25 - 3) \ 2 = 11, so the lanes sit
    ''' at y = 1 and y = 13. Too small an area skips painting, and a missing AvanceBarra draws both
    ''' lanes as -1, that is, with a dash.
    ''' </summary>
    Private Shared Sub AlPintarBarraAvance(sender As Object, e As PaintEventArgs)
        Dim panel As Panel = TryCast(sender, Panel)
        If panel Is Nothing Then Return
        Dim rect As Rectangle = panel.ClientRectangle
        If rect.Width <= 6 OrElse rect.Height <= 8 Then Return
        Dim av As AvanceBarra = TryCast(panel.Tag, AvanceBarra)
        Dim alto As Integer = (rect.Height - 3) \ 2
        If alto < 5 Then Return
        PintarCarril(e.Graphics, New Rectangle(1, 1, rect.Width - 2, alto), "Producción", If(av Is Nothing, -1, av.Produccion), ColorProduccionIni, ColorProduccionFin)
        PintarCarril(e.Graphics, New Rectangle(1, alto + 2, rect.Width - 2, alto), "Calidad", If(av Is Nothing, -1, av.Calidad), ColorCalidadIni, ColorCalidadFin)
    End Sub

    ''' <summary>
    ''' Fills the lane with the empty colour and then draws a horizontal gradient proportional to
    ''' the percentage. A negative pct shows "—" with no fill, and other values are clamped to 0 to
    ''' 100. For example, a width of 200 and pct 37 gives a fill of CInt(74.0) = 74 px, and pct 150
    ''' is drawn as 100%.
    ''' </summary>
    Private Shared Sub PintarCarril(g As Graphics, zona As Rectangle, rotulo As String, pct As Integer, desde As Color, hasta As Color)
        If zona.Width <= 4 OrElse zona.Height <= 4 Then Return
        Using vacio As SolidBrush = New SolidBrush(ColorCarrilVacio)
            g.FillRectangle(vacio, zona)
        End Using
        Dim texto As String
        Dim relleno As Integer
        If pct < 0 Then
            texto = rotulo & " —" : relleno = 0
        Else
            Dim valor As Integer = Math.Max(0, Math.Min(100, pct))
            texto = rotulo & " " & valor.ToString(CultureInfo.InvariantCulture) & "%"
            relleno = CInt(zona.Width * valor / 100.0)
        End If
        If relleno > 0 Then
            Using degradado As LinearGradientBrush = New LinearGradientBrush(zona, desde, hasta, LinearGradientMode.Horizontal)
                g.FillRectangle(degradado, New Rectangle(zona.X, zona.Y, relleno, zona.Height))
            End Using
        End If
        Dim textoZona As Rectangle = New Rectangle(zona.X + 5, zona.Y, zona.Width - 6, zona.Height)
        Using fuente As Font = New Font("Tahoma", 7.5F, FontStyle.Bold)
            ' The label is drawn twice under two clips, in white over the filled part and in the
            ' caption colour over the empty part, so text that crosses the fill edge changes
            ' colour at that edge.
            If relleno > 0 Then
                g.SetClip(New Rectangle(zona.X, zona.Y, relleno, zona.Height))
                TextRenderer.DrawText(g, texto, fuente, textoZona, Color.White, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            End If
            If relleno < zona.Width Then
                g.SetClip(New Rectangle(zona.X + relleno, zona.Y, zona.Width - relleno, zona.Height))
                TextRenderer.DrawText(g, texto, fuente, textoZona, ColorRotulo, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            End If
            ' The clip is cleared so the border below is drawn over the full lane.
            g.ResetClip()
        End Using
        Using borde As Pen = New Pen(ColorCarrilBorde)
            ' One pixel is subtracted because DrawRectangle draws its outline one pixel past the
            ' given width and height.
            g.DrawRectangle(borde, New Rectangle(zona.X, zona.Y, zona.Width - 1, zona.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Stores both percentages in the bar's AvanceBarra, creating one if Tag holds something else,
    ''' and invalidates the bar so the Paint handler redraws it. Pass -1 to show a dash in a lane.
    ''' </summary>
    Private Shared Sub FijarAvance(barra As Panel, produccion As Integer, calidad As Integer)
        If barra Is Nothing Then Return
        Dim av As AvanceBarra = TryCast(barra.Tag, AvanceBarra)
        If av Is Nothing Then
            av = New AvanceBarra()
            barra.Tag = av
        End If
        av.Produccion = produccion
        av.Calidad = calidad
        barra.Invalidate()
    End Sub

    ''' <summary>
    ''' Keys not registered in _kpis are ignored without error.
    ''' </summary>
    Private Sub FijarKpi(clave As String, valor As String)
        Dim etiqueta As Label = Nothing
        If _kpis.TryGetValue(clave, etiqueta) Then etiqueta.Text = valor
    End Sub

    ''' <summary>
    ''' Same lookup as above, but also recolours the label, for values that must stand out.
    ''' </summary>
    Private Sub FijarKpi(clave As String, valor As String, color As Color)
        Dim etiqueta As Label = Nothing
        If _kpis.TryGetValue(clave, etiqueta) Then
            etiqueta.Text = valor
            etiqueta.ForeColor = color
        End If
    End Sub

    ''' <summary>
    ''' Lists the keys registered by the global panel: the four metrics, the nine cells of the inch
    ''' grid and the progress caption.
    ''' </summary>
    Private Shared Function ClavesGlobales() As String()
        Return New String() {"g_total", "g_faltas", "g_aceptados", "g_avanzados",
                             "g_pulg_total", "g_pulg_campo", "g_pulg_taller",
                             "g_pulg_sold", "g_pulg_sold_campo", "g_pulg_sold_taller",
                             "g_pulg_pdte", "g_pulg_pdte_campo", "g_pulg_pdte_taller",
                             "g_avance"}
    End Function


    ''' <summary>
    ''' Joins the subtitle parts with " · ". The subject text is added only when it is not blank,
    ''' and the fault count only when it is above zero. The circuit count uses grouped
    ''' current-culture formatting, while the fault count uses invariant formatting.
    ''' </summary>
    Private Sub ActualizarSubtitulo(circuitos As Integer, conFaltas As Integer, soldadas As Double, total As Double)
        Dim texto As New StringBuilder()
        texto.Append("Asunto ").Append(_asunto.ToString(CultureInfo.InvariantCulture))
        If Not String.IsNullOrWhiteSpace(asunto_txt) Then texto.Append(" · ").Append(asunto_txt)
        texto.Append(" · ").Append(circuitos.ToString("N0", CultureInfo.CurrentCulture)).Append(" circuitos")
        If conFaltas > 0 Then texto.Append(" · ").Append(conFaltas.ToString(CultureInfo.InvariantCulture)).Append(" con faltas abiertas")
        texto.Append(" · avance soldadura ").Append(FormatoPorcentaje(soldadas, total))
        ' The assignment mode shown depends on CircuitoSpoolAsignacion.EsModoSpool for the current
        ' subject.
        texto.Append(" · asignacion por ").Append(If(CircuitoSpoolAsignacion.EsModoSpool(_asunto), "spool", "union"))
        lb_subtitulo.ForeColor = Color.SteelBlue
        lb_subtitulo.Text = texto.ToString()
    End Sub

    ''' <summary>
    ''' Builds a one-row query with three counts for the subject: live circuits, distinct live
    ''' circuits with at least one fault that is neither deleted nor closed, and distinct live
    ''' circuits that have a dated, live row for the stage id returned by SqlIdEtapaFinal. The joins
    ''' require the circuit itself to be live, so faults or dates of deleted circuits are not
    ''' counted.
    ''' </summary>
    Private Shared Function SqlConteosGlobales(idAsunto As Integer) As String
        Dim asunto As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return _
"SELECT " &
"(SELECT COUNT(*) FROM gstpr_wm_circuitos c " &
    " WHERE c.f_eliminar IS NULL AND c.id_asunto = " & asunto & ") AS total_circuitos, " &
"(SELECT COUNT(DISTINCT f.id_circuito) FROM DodoM_circuitos_faltas f " &
    " INNER JOIN gstpr_wm_circuitos c ON c.id_circuito = f.id_circuito AND c.f_eliminar IS NULL " &
    " WHERE f.f_eliminar IS NULL AND f.f_cierre IS NULL AND c.id_asunto = " & asunto & ") AS circuitos_con_faltas, " &
"(SELECT COUNT(DISTINCT fd.id_circuito) FROM DodoM_circuitos_fechas_datos fd " &
    " INNER JOIN gstpr_wm_circuitos c ON c.id_circuito = fd.id_circuito AND c.f_eliminar IS NULL " &
    " WHERE fd.f_eliminar IS NULL AND fd.f_etapa IS NOT NULL AND c.id_asunto = " & asunto &
    " AND fd.id_circ_fechas = (" & SqlIdEtapaFinal(idAsunto) & ")) AS circuitos_aceptados;"
    End Function

End Class
