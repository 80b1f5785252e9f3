''' <summary>
''' Builds a production-summary window for the subject in _asunto. On load it fills three two-column
''' grids of buttons from the database (contract units, zones, equipment types) and adds a column of
''' function buttons; each button is highlighted as the only selection within its own panel. Load
''' also makes sure the output folder exists and keeps its path in _ruta. After a confirmation, the
''' print-summary button runs a series of per-equipment-type progress queries, an hours-valuation
''' query, a clock-in hours query and a planned-progress query; all but the last filter by _asunto.
''' The results go as lists of DataSets and totals to Formatos_Excel, which writes the workbook into
''' _ruta.
''' </summary>
Public Class Resumen_Produccion
    ''' <summary>
    ''' _asunto, _auth_id and _id_cliente must be set by whoever opens the form before Load runs,
    ''' because Load and every handler build their helper objects from them. _asunto is concatenated
    ''' straight into the SQL text, and as an Integer it always yields a plain number there.
    ''' </summary>
    Public _id_cliente As String, _asunto As Integer, _auth_id As String, id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList

    ''' <summary>
    ''' Output folder for the report. It is filled at the end of Load with the path returned by
    ''' crear_directorio, trailing backslash included, and imprimir_resumen_produccion later passes
    ''' it on to Formatos_Excel.
    ''' </summary>
    Public _ruta As String = ""
    Public texto_asunto As String = "", orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    ''' <summary>
    ''' Builds the dynamic UI in a fixed order: caption, unit grid, zone grid, equipment-type grid,
    ''' function buttons, then the output folder. Every grid button is wired to
    ''' seleccionar_boton_unico, so selection state lives only in each button's BackColor and Tag.
    ''' </summary>
    Private Sub Resumen_Produccion_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cc As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim sql As String
        Dim dt As DataTable
        Dim tt As ToolTip

        ' Looks up the subject's display name by its id and appends it to the existing caption
        ' after a space, so the designer title stays as the prefix.
        Dim asunto As String = fc.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")

        Me.Text = Me.Text & " " & asunto

        '************************************************************************
        sql = "SELECT c.id_contrato_unidad, UPPER(u.cod_unidad) as cod_unidad FROM DodoM_norravex_contrato_unidad as c 
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad WHERE c.f_eliminar IS NULL AND cc.id_asunto = " & _asunto & ";"

        ' Contract units of this subject's contract clients, skipping rows marked deleted in
        ' f_eliminar; cod_unidad comes back upper-cased for the button text.
        dt = fc.Consulta_datatable(sql)

        Dim tlp_unidad As New TableLayoutPanel
        With tlp_unidad
            .Location = New Point(1, 1)
            .Name = "tlp_unidad"
            .ColumnCount = 2
            ' Two columns and enough rows for every result. Int truncates, so 5 units give 1 +
            ' Int(2.5) = 3 rows and 4 units give 1 + 2 = 3 rows, which leaves one spare row when
            ' the count is even. With no rows the panel still has one row.
            .RowCount = 1 + Int(dt.Rows.Count / .ColumnCount)
            .AutoSize = True
            .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        End With
        For i = 0 To tlp_unidad.RowCount - 1
            ' Percent styles share the space in proportion to their values, so giving every row
            ' 1/RowCount (0.333 for three rows) makes the rows equal in height. The column styles
            ' below follow the same rule.
            tlp_unidad.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad.RowCount))
        Next
        For i = 0 To tlp_unidad.ColumnCount - 1
            tlp_unidad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad.ColumnCount))
        Next
        tlp_unidad.Dock = DockStyle.Fill
        Dim fila As Integer = 0
        Dim columna As Integer = 0

        ' Fills the grid left to right, then top to bottom. columna advances with each button and
        ' wraps to 0 on the next fila once it reaches ColumnCount, so the third of five units
        ' lands at column 0, row 1.
        For Each row In dt.Rows
            Dim b_unidad_contrato As New Button
            ' The button is named bt_ plus the unit code, and its caption puts the contract-unit
            ' id in brackets before the code.
            b_unidad_contrato = fc.crear_cuadro_herramienta(5, "bt_" & row("cod_unidad"), "(" & row("id_contrato_unidad") & ") " & row("cod_unidad"), 0, 1)
            ' All unit buttons share this click handler, which clears every other button in
            ' tlp_unidad before highlighting the clicked one.
            AddHandler b_unidad_contrato.Click, AddressOf seleccionar_boton_unico
            tlp_unidad.Controls.Add(b_unidad_contrato, columna, fila)
            tlp_unidad.SetColumnSpan(b_unidad_contrato, 1)
            columna += 1
            If columna = tlp_unidad.ColumnCount Then
                fila += 1
                columna = 0
            End If
        Next
        ' The panel becomes the buttons' Parent, which is the container seleccionar_boton_unico
        ' scans, so a selection in one group box never clears a selection in another.
        gb_unidad_contrato.Controls.Add(tlp_unidad)

        '************** TOOLTIP PARA LOS CUADRADOS **************************************************

        tt = New ToolTip
        ' One ToolTip instance serves all the grids. Each button's tooltip repeats its own
        ' caption, so the full text shows on hover.
        For Each b_unidad_contrato As Button In fc.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim boton As New Button
            boton = b_unidad_contrato
            tt.SetToolTip(boton, boton.Text)
        Next

        '************************************************************************
        sql = "SELECT z.id_zona_solvirel, UPPER(z.cod_zona_solvirel) as cod_zona FROM DodoM_norravex_zona_solvirel as z 
WHERE z.f_eliminar IS NULL AND z.id_proceso_seleccion IN (SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ");"

        ' Zones whose selection process is one of those linked to this subject's contract clients,
        ' excluding deleted zones.
        dt = fc.Consulta_datatable(sql)

        Dim tlp_zonas As New TableLayoutPanel
        With tlp_zonas
            .Location = New Point(1, 1)
            .Name = "tlp_zonas"
            .ColumnCount = 2
            ' Same row rule as the unit grid: 1 + Int(count / 2).
            .RowCount = 1 + Int(dt.Rows.Count / .ColumnCount)
            .AutoSize = True
            .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        End With
        For i = 0 To tlp_zonas.RowCount - 1
            tlp_zonas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_zonas.RowCount))
        Next
        For i = 0 To tlp_zonas.ColumnCount - 1
            tlp_zonas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_zonas.ColumnCount))
        Next
        tlp_zonas.Dock = DockStyle.Fill
        ' fila and columna carry over from the unit grid, so they must be reset before the zone
        ' buttons are placed.
        fila = 0
        columna = 0

        For Each row In dt.Rows
            Dim b_zonas_contrato As New Button
            ' Unlike the unit buttons, the name here is the bare zone id, while the caption pairs
            ' the id in brackets with the upper-cased zone code.
            b_zonas_contrato = fc.crear_cuadro_herramienta(5, row("id_zona_solvirel"), "(" & row("id_zona_solvirel") & ") " & row("cod_zona"), 0, 1)
            AddHandler b_zonas_contrato.Click, AddressOf seleccionar_boton_unico
            tlp_zonas.Controls.Add(b_zonas_contrato, columna, fila)
            tlp_zonas.SetColumnSpan(b_zonas_contrato, 1)
            columna += 1
            If columna = tlp_zonas.ColumnCount Then
                fila += 1
                columna = 0
            End If
        Next
        gb_zonas.Controls.Add(tlp_zonas)

        '************** TOOLTIP PARA LOS CUADRADOS **************************************************

        For Each b_zona_contrato As Button In fc.ObtenerControles(Of Button)(gb_zonas)
            Dim boton As New Button
            boton = b_zona_contrato
            tt.SetToolTip(boton, boton.Text)
        Next

        '************************************************************************
        sql = "SELECT t.id_tipo_equipo, t.cod_tipo_equipo FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;"

        ' Every equipment type not marked deleted, with no subject filter, so this grid shows the
        ' same buttons whatever _asunto is.
        dt = fc.Consulta_datatable(sql)

        Dim tlp_tipos_equipos As New TableLayoutPanel
        With tlp_tipos_equipos
            .Location = New Point(1, 1)
            .Name = "tlp_tipos_equipos"
            .ColumnCount = 2
            .RowCount = 1 + Int(dt.Rows.Count / .ColumnCount)
            .AutoSize = True
            .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        End With
        For i = 0 To tlp_tipos_equipos.RowCount - 1
            tlp_tipos_equipos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_tipos_equipos.RowCount))
        Next
        For i = 0 To tlp_tipos_equipos.ColumnCount - 1
            tlp_tipos_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipos_equipos.ColumnCount))
        Next
        tlp_tipos_equipos.Dock = DockStyle.Fill
        fila = 0
        columna = 0

        For Each row In dt.Rows
            Dim b_tipos_equipos As New Button
            ' Named by the type code. No explicit column span is set here, so the default span of
            ' one applies.
            b_tipos_equipos = fc.crear_cuadro_herramienta(5, row("cod_tipo_equipo"), "(" & row("id_tipo_equipo") & ") " & row("cod_tipo_equipo"), 0, 1)
            AddHandler b_tipos_equipos.Click, AddressOf seleccionar_boton_unico
            tlp_tipos_equipos.Controls.Add(b_tipos_equipos, columna, fila)
            columna += 1
            If columna = tlp_tipos_equipos.ColumnCount Then
                fila += 1
                columna = 0
            End If
        Next
        gb_tipos_equipos.Controls.Add(tlp_tipos_equipos)

        '************************************************************************
        '************** TOOLTIP PARA LOS CUADRADOS **************************************************

        For Each b_tipos_equipos As Button In fc.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim boton As New Button
            boton = b_tipos_equipos
            tt.SetToolTip(boton, boton.Text)
        Next

        '************************************************************************
        Dim tlp_funciones As New TableLayoutPanel
        ' Single-column panel with four equal rows for the function buttons. Only rows 0 and 1 get
        ' a button, so two rows stay empty.
        With tlp_funciones
            .Location = New Point(1, 1)
            .Name = "tlp_funciones"
            .ColumnCount = 1
            .RowCount = 4
            .AutoSize = True
            .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        End With
        For i = 0 To tlp_funciones.RowCount - 1
            tlp_funciones.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_funciones.RowCount))
        Next
        For i = 0 To tlp_funciones.ColumnCount - 1
            tlp_funciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_funciones.ColumnCount))
        Next
        tlp_funciones.Dock = DockStyle.Fill
        fila = 0
        columna = 0


        Dim b_imprimir As New Button
        b_imprimir = fc.crear_cuadro_herramienta(5, "bt_imprimir_resumen", "Imprimir Resumen", 0, 1)
        ' Handlers attached to one button run in the order they were added: the button is
        ' highlighted first, then the confirmation and export start.
        AddHandler b_imprimir.Click, AddressOf seleccionar_boton_unico
        AddHandler b_imprimir.Click, AddressOf imprimir_resumen_produccion

        tlp_funciones.Controls.Add(b_imprimir, 0, 0)

        Dim b_imprimir_seleccion As New Button
        ' The b_imprimir variable is reused for the second button. The first button is already
        ' held by the panel, so reassigning the variable leaves it in place.
        b_imprimir = fc.crear_cuadro_herramienta(5, "bt_imprimir_seleccion", "Imprimir Selección", 0, 1)

        ' This button gets only the selection handler. Clicking it highlights it within
        ' tlp_funciones and removes the highlight from the print-summary button, but starts no
        ' export.
        AddHandler b_imprimir.Click, AddressOf seleccionar_boton_unico

        tlp_funciones.Controls.Add(b_imprimir, 0, 1)
        ' Function buttons live in tlp_funciones, so their selection is independent of the three
        ' data grids.
        gb_funciones.Controls.Add(tlp_funciones)

        '************************************************************************

        '************** TOOLTIP PARA LOS CUADRADOS **************************************************

        For Each b_tipos_equipos As Button In fc.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim boton As New Button
            boton = b_tipos_equipos
            tt.SetToolTip(boton, boton.Text)
        Next

        ' Runs last in Load. The returned path, with its trailing backslash, is the folder the
        ' export later writes into.
        _ruta = crear_directorio("C:\Solvirel_dodom\Resumen_produccion")
    End Sub

    ''' <summary>
    ''' Makes sure the folder exists and returns it with a trailing backslash, so callers can append
    ''' a file name directly. Directory.CreateDirectory also creates any missing parent folders; the
    ''' Exists check just skips the call when the folder is already there.
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If

        Return ruta & "\"

    End Function

    ''' <summary>
    ''' Makes the clicked button the only selected one among the Buttons that ObtenerControles
    ''' returns for its Parent panel. State is kept in two places: PaleGreen with Tag 1 means
    ''' selected, and SystemColors.Control with Tag 0 means not selected.
    ''' </summary>
    Private Sub seleccionar_boton_unico(sender As Object, e As EventArgs)
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim rb As New Button
        rb = CType(sender, Button)
        ' Resetting every button first and marking the sender afterwards matters, because the
        ' sender is also in this list; the reverse order would clear the mark just set.
        For Each rb_hermano As Button In fc.ObtenerControles(Of Button)(rb.Parent)
            Dim r_b_h As New Button
            r_b_h = rb_hermano
            r_b_h.BackColor = SystemColors.Control
            r_b_h.Tag = 0
        Next
        ' sender is typed Object, so these two assignments rely on late binding, which needs
        ' Option Strict off.
        sender.BackColor = Color.PaleGreen
        sender.Tag = 1
    End Sub

    ''' <summary>
    ''' Toggle variant: flips one button between selected (PaleGreen, Tag 1) and not selected
    ''' (Control, Tag 0) without touching its siblings, which lets several buttons in a panel be on
    ''' at once.
    ''' </summary>
    Private Sub seleccionar_boton(sender As Button, e As EventArgs)
        Dim rb As New Button
        rb = sender
        If rb.BackColor = Color.PaleGreen Then
            rb.BackColor = SystemColors.Control
            rb.Tag = 0
        Else
            rb.BackColor = Color.PaleGreen
            rb.Tag = 1
        End If
    End Sub

    ''' <summary>
    ''' Export handler for the print-summary button; No or Cancel in the dialog does nothing. After
    ''' Yes it fills four lists of DataSets, each with its own pass over the equipment-type rows of
    ''' dt. It then adds an hours DataSet and three numbers and passes everything with _ruta to
    ''' Formatos_Excel.excel_resumen_produccion.
    ''' </summary>
    Private Sub imprimir_resumen_produccion(sender As Object, e As EventArgs)
        Dim fc As New JalnoVio.Funciones(_asunto, _auth_id, _id_cliente)
        Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        'Definimos el boton que nos han pasado por el parametro sender
        Dim rb As New Button
        rb = sender
        'Mensaje para confirmar la descarga del informe de resumen de produccion
        If MsgBox("Desea imprimir el Resumen de produccion especificado", vbYesNoCancel) = vbYes Then
            'Este es el nombre del informe final
            Dim Nombre_informe As String = "AvanceParada_Zalreto 2024 "
            ' The name is the fixed prefix followed by the current date as yyyyMMdd and Rev0, with
            ' no separator, so it changes only from one day to the next.
            Nombre_informe = Nombre_informe & Now.ToString("yyyyMMdd") & "Rev0"
            'Toda la informacion que necesitamoss que sera coincidente en todos los documentos de excel a generar
            Dim dt As New DataTable
            'Los tipos de equipos que filtraremos en relacion de todos los que disponemos,
            dt = fc.Consulta_datatable(
                            "SELECT DISTINCT
te.id_tipo_equipo, te.cod_tipo_equipo
FROM DodoM_norravex_tipo_equipo as te
LEFT JOIN DodoM_norravex_fases_tipo_equipo as ft on ft.id_tipo_equipo=te.id_tipo_equipo and ft.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_tipo_equipo=ft.id_fase_tipo_equipo and fa.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo and ue.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=ue.id_contrato_unidad and cu.f_eliminar IS NULL
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=cu.id_contrato_cliente and cc.f_eliminar IS NULL
WHERE cc.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion IN 
(SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ")) AND ft.id_asunto = " & _asunto & ";")
            Dim ds As New DataSet
            ds.Tables.Add(dt)
            Dim tipos_equipo As String = ""

            Dim dt_f As New DataTable
            ' Every contract unit whose contract client shares a selection process with this
            ' subject's contract clients. tipos_equipo is built from these contract-unit ids, and
            ' every progress query below filters on that list.
            dt_f = fc.Consulta_datatable(
                            "SELECT DISTINCT cu.id_contrato_unidad FROM DodoM_norravex_contrato_unidad as cu 
WHERE cu.id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_proceso_seleccion IN 
(SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & "));")
            ' Builds a comma list by prepending: ids 3, 7 and 9 give 9, 7, 3 followed by a
            ' trailing separator, which the next line cuts off so the list can sit inside the IN (
            ' ... ) of the later queries.
            For Each r As Object In dt_f.Rows
                tipos_equipo = r("id_contrato_unidad") & ", " & tipos_equipo
            Next
            ' Removes the final comma and space. With no contract units the string is empty and
            ' Substring(0, -2) throws ArgumentOutOfRangeException, so the export needs at least
            ' one contract unit.
            tipos_equipo = tipos_equipo.Substring(0, tipos_equipo.Length - 2)

            Dim ds_lista As New List(Of DataSet)
            ' dt holds each equipment type that has phases defined for this subject and applied
            ' phases on unit equipment of contract clients that share its selection process; the
            ' WHERE conditions on cc and ft drop rows where those LEFT JOINs found nothing. This
            ' first pass builds one per-unit, per-phase progress table for each type row.
            For Each row As Object In dt.Rows
                Dim ID_tipos_equipo As String = row("id_tipo_equipo")
                Dim order As String = "e.id_tipo_equipo ASC"
                ' The string is compared with a number, so VB converts it and compares
                ' numerically. Types 14 and 18 are reported together: their id list becomes 14,18
                ' inside the IN clause, and the type order flips to descending, so within each
                ' unit 18 is listed before 14.
                If ID_tipos_equipo = 14 Or ID_tipos_equipo = 18 Then
                    ID_tipos_equipo = "14,18"
                    order = "e.id_tipo_equipo DESC"
                End If
                ' The queries below share two conventions. Phase labels are [NN], a line break,
                ' then the phase code, with the order zero-padded so that text sorting follows
                ' numeric order up to 99 (order 3 gives [03]). Progress comes back as text
                ' starting with a quote, which Excel treats as a literal-text marker, so a value
                ' like 3/5 is not turned into a date.
                Dim dt_aux As New DataTable
                ' Per contract unit and phase, a done/total text. The inner query groups by type,
                ' unit equipment and phase label and counts progress records at 100; the window
                ' count then counts those grouped rows per phase, contract unit and type. The
                ' outer query sums the done counts, so five equipment in a unit with three at 100
                ' give '3/5. Only unit equipment linked to an OT with ot_tnp = 'Ot' counts.
                dt_aux = fc.Consulta_datatable(
                    "SELECT
	e.id_tipo_equipo
	, u.cod_unidad
	, e.cod_fase
	, CONVERT ( CONCAT( '\'', sum( e.avance ), '/', e.cuenta_unidad ), CHAR ) AS avance
	, e.orden 
	FROM
	(	SELECT
	a.id_fase_aplicada
	, CONCAT( '[', LPAD( fe.orden, 2, '0' ), ']', CHAR ( 10 ), f.cod_fase ) AS cod_fase 
	, sum(IF(a.avance = 100, 1, 0)) as avance
	, fe.id_tipo_equipo
	, ue.id_contrato_unidad
	, fa.id_fase_tipo_equipo
	, fa.id_unidad_equipo
	, LPAD( fe.orden, 2, '0' ) AS orden 
	, COUNT( a.id_fase_aplicada ) over w AS cuenta_unidad 
	FROM DodoM_norravex_avances_equipos as a
	LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_aplicada=a.id_fase_aplicada and fa.f_eliminar IS NULL AND fa.f_anular IS NULL 
	LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo and fe.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase and f.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo AND ue.f_eliminar IS NULL
	WHERE a.f_eliminar IS NULL AND a.f_anular IS NULL AND
	ue.id_contrato_unidad IN ( " & tipos_equipo & " ) AND 
	fe.id_tipo_equipo IN ( " & ID_tipos_equipo & " ) AND fe.id_asunto = " & _asunto & " AND 
	fa.id_unidad_equipo IN (SELECT DISTINCT p.id_unidad_equipo FROM DodoM_norravex_equipos_ots_produccion as p LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot WHERE o.ot_tnp = 'Ot' AND o.f_eliminar IS NULL)
	GROUP BY 
	fe.id_tipo_equipo
	, fa.id_unidad_equipo
	, cod_fase
	window w AS ( PARTITION BY fa.id_fase_tipo_equipo, ue.id_contrato_unidad, fe.id_tipo_equipo ) 
	ORDER BY fa.id_unidad_equipo ) as e
	LEFT JOIN (SELECT u.id_unidad, u.cod_unidad, c.id_contrato_unidad FROM DodoM_norravex_unidad as u LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_unidad=u.id_unidad) as u on u.id_contrato_unidad=e.id_contrato_unidad
	GROUP BY
	e.id_tipo_equipo
	, e.id_contrato_unidad
	, e.id_fase_tipo_equipo
    ORDER BY 
    u.cod_unidad ASC
	, " & order & " 
	, e.orden;")
                Dim ds3 As New DataSet
                ds3.Tables.Add(dt_aux)
                ' Names the set ds_ plus the id list with commas turned into underscores, for
                ' example ds_5 or ds_14_18.
                ds3.DataSetName = "ds_" & ID_tipos_equipo.Replace(",", "_")

                ' List.Contains compares DataSet references and ds3 is new on every pass, so each
                ' type row adds one entry. When both 14 and 18 exist, two sets named ds_14_18 with
                ' the same content are added.
                If Not ds_lista.Contains(ds3) Then
                    ds_lista.Add(ds3)
                End If
            Next

            ' Second pass: per-phase totals over all the listed contract units together, one
            ' DataSet per type row, named dstotales_ plus the id list.
            Dim ds_totales As New List(Of DataSet)
            For Each row As Object In dt.Rows
                Dim dt_aux As New DataTable
                Dim ID_tipos_equipos As String = row("id_tipo_equipo")
                If ID_tipos_equipos = 14 Or ID_tipos_equipos = 18 Then
                    ID_tipos_equipos = "14,18"
                    ' For 14 and 18 together, the type column is the constant 14 and each window
                    ' partition is a single applied phase. The outer query groups only by phase
                    ' label and sums both the done counts and the totals, so phases of either type
                    ' with the same label share one line, ordered by phase order.
                    dt_aux = fc.Consulta_datatable("
SELECT
	14 as id_tipo_equipo
	, e.cod_fase
	, CONVERT ( CONCAT( '\'', sum( e.avance ), '/', sum(e.cuenta_unidad )), CHAR ) AS avance
	, e.orden 
	FROM
	(	SELECT
	a.id_fase_aplicada
	, CONCAT( '[', LPAD( fe.orden, 2, '0' ), ']', CHAR ( 10 ), f.cod_fase ) AS cod_fase 
	, sum(IF(a.avance = 100, 1, 0)) as avance
	, fe.id_tipo_equipo
	, ue.id_contrato_unidad
	, fa.id_fase_tipo_equipo
	, fa.id_unidad_equipo
	, LPAD( fe.orden, 2, '0' ) AS orden 
	, COUNT( a.id_fase_aplicada ) over w AS cuenta_unidad 
	FROM DodoM_norravex_avances_equipos as a
	LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_aplicada=a.id_fase_aplicada and fa.f_eliminar IS NULL AND fa.f_anular IS NULL
	LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo and fe.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase and f.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo AND ue.f_eliminar IS NULL
	WHERE 
	a.f_eliminar IS NULL AND a.f_anular IS NULL AND
	ue.id_contrato_unidad IN ( " & tipos_equipo & " ) AND 
	fe.id_tipo_equipo IN ( " & ID_tipos_equipos & " ) AND fe.id_asunto = " & _asunto & " AND 
	fa.id_unidad_equipo IN (SELECT DISTINCT p.id_unidad_equipo FROM DodoM_norravex_equipos_ots_produccion as p LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot WHERE o.ot_tnp = 'Ot' AND o.f_eliminar IS NULL)
	GROUP BY 
fa.id_unidad_equipo
	, cod_fase
	window w AS ( PARTITION BY a.id_fase_aplicada ) 
	ORDER BY fa.id_unidad_equipo ) as e
	LEFT JOIN (SELECT u.id_unidad, u.cod_unidad, c.id_contrato_unidad FROM DodoM_norravex_unidad as u LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_unidad=u.id_unidad) as u on u.id_contrato_unidad=e.id_contrato_unidad
	GROUP BY
	e.cod_fase
    ORDER BY 
    e.orden ASC;")
                Else
                    ' For any other type the window partitions by phase and type without the
                    ' contract unit, so the total counts the grouped equipment rows of that phase
                    ' across all listed units. The outer query groups by type and phase and has no
                    ' ORDER BY.
                    dt_aux = fc.Consulta_datatable(
                "SELECT
	e.id_tipo_equipo
	, e.cod_fase
	, CONVERT ( CONCAT( '\'', sum( e.avance ), '/', e.cuenta_unidad ), CHAR ) AS avance
	, e.orden 
	FROM
	(	SELECT
	a.id_fase_aplicada
	, CONCAT( '[', LPAD( fe.orden, 2, '0' ), ']', CHAR ( 10 ), f.cod_fase ) AS cod_fase 
	, sum(IF(a.avance = 100, 1, 0)) as avance
	, fe.id_tipo_equipo
	, ue.id_contrato_unidad
	, fa.id_fase_tipo_equipo
	, fa.id_unidad_equipo
	, LPAD( fe.orden, 2, '0' ) AS orden 
	, COUNT( a.id_fase_aplicada ) over w AS cuenta_unidad 
	FROM DodoM_norravex_avances_equipos as a
	LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_aplicada=a.id_fase_aplicada and fa.f_eliminar IS NULL AND fa.f_anular IS NULL
	LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo and fe.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase and f.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo AND ue.f_eliminar IS NULL
	WHERE 
	a.f_eliminar IS NULL AND a.f_anular IS NULL AND
	ue.id_contrato_unidad IN ( " & tipos_equipo & " ) AND 
	fe.id_tipo_equipo IN ( " & ID_tipos_equipos & " ) AND fe.id_asunto = " & _asunto & " AND 
	fa.id_unidad_equipo IN (SELECT DISTINCT p.id_unidad_equipo FROM DodoM_norravex_equipos_ots_produccion as p LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot WHERE o.ot_tnp = 'Ot' AND o.f_eliminar IS NULL)
	GROUP BY 
	fa.id_unidad_equipo
	, cod_fase
	window w AS ( PARTITION BY fa.id_fase_tipo_equipo, fe.id_tipo_equipo ) 
	ORDER BY fa.id_unidad_equipo ) as e
	LEFT JOIN (SELECT u.id_unidad, u.cod_unidad, c.id_contrato_unidad FROM DodoM_norravex_unidad as u LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_unidad=u.id_unidad) as u on u.id_contrato_unidad=e.id_contrato_unidad
	GROUP BY
	e.id_tipo_equipo
	, e.id_fase_tipo_equipo;")
                End If
                Dim ds_total As New DataSet
                ds_total.Tables.Add(dt_aux)
                ds_total.DataSetName = "dstotales_" & ID_tipos_equipos.Replace(",", "_")
                ' Same reference comparison as for ds_lista, so every type row adds its own entry.
                If Not ds_totales.Contains(ds_total) Then
                    ds_totales.Add(ds_total)
                End If
            Next

            ' Third pass: per contract unit and type, how many unit equipment are finished out of
            ' how many there are.
            Dim ds_dpto As New List(Of DataSet)
            For Each row As Object In dt.Rows
                Dim dt_aux As New DataTable
                Dim ID_tipos_equipos As String = row("id_tipo_equipo")
                If ID_tipos_equipos = 14 Or ID_tipos_equipos = 18 Then
                    ID_tipos_equipos = "14,18"
                    ' The inner query groups per unit equipment, and IF(COUNT = SUM of records at
                    ' 100) is 1 only when every progress record of that equipment is at 100. The
                    ' window then sums those flags and counts the grouped rows per contract unit
                    ' and type, so a unit with four equipment of which one is complete gives '1/4.
                    ' Here rows are ordered by unit code, then type descending.
                    dt_aux = fc.Consulta_datatable(
                    "SELECT
	e.id_tipo_equipo
	, u.cod_unidad
	, CONVERT ( CONCAT( '\'', e.avance_fase, '/', e.cuenta_fase ), CHAR ) AS avance
	FROM
	(	SELECT
	CONCAT( '[', LPAD( fe.orden, 2, '0' ), ']', CHAR ( 10 ), f.cod_fase ) AS cod_fase 
	, SUM(IF ( COUNT( f.cod_fase ) = SUM( IF ( a.avance = 100, 1, 0 )), 1, 0 )) over w AS avance_fase
	, fe.id_tipo_equipo
	, ue.id_contrato_unidad
	, fa.id_fase_tipo_equipo
	, fa.id_unidad_equipo
	, LPAD( fe.orden, 2, '0' ) AS orden 
	, COUNT( f.cod_fase ) over w AS cuenta_fase 	
		
	FROM DodoM_norravex_avances_equipos as a
	LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_aplicada=a.id_fase_aplicada and fa.f_eliminar IS NULL AND fa.f_anular IS NULL 
	LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo and fe.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase and f.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo AND ue.f_eliminar IS NULL
	WHERE
	a.f_eliminar IS NULL AND a.f_anular IS NULL AND
	ue.id_contrato_unidad IN ( " & tipos_equipo & " ) AND 
	fe.id_tipo_equipo IN ( " & ID_tipos_equipos & " ) AND fe.id_asunto = " & _asunto & " AND 
	fa.id_unidad_equipo IN (SELECT DISTINCT p.id_unidad_equipo FROM DodoM_norravex_equipos_ots_produccion as p LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot WHERE o.ot_tnp = 'Ot' AND o.f_eliminar IS NULL)
	GROUP BY 
	fe.id_tipo_equipo
	, fa.id_unidad_equipo
	, ue.id_contrato_unidad
	window w AS ( PARTITION BY ue.id_contrato_unidad, fe.id_tipo_equipo ) 
	ORDER BY fa.id_unidad_equipo ) as e
	LEFT JOIN (SELECT u.id_unidad, u.cod_unidad, c.id_contrato_unidad FROM DodoM_norravex_unidad as u LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_unidad=u.id_unidad) as u on u.id_contrato_unidad=e.id_contrato_unidad
	
	GROUP BY
	e.id_tipo_equipo
	, e.id_contrato_unidad

	ORDER BY 
	u.cod_unidad ASC
	, e.id_tipo_equipo DESC;")
                Else
                    ' Single type: the same counting, ordered by type and then by unit code.
                    dt_aux = fc.Consulta_datatable(
                    "SELECT
	e.id_tipo_equipo
	, u.cod_unidad
	, CONVERT ( CONCAT( '\'', e.avance_fase, '/', e.cuenta_fase ), CHAR ) AS avance
	FROM
	(	SELECT
	CONCAT( '[', LPAD( fe.orden, 2, '0' ), ']', CHAR ( 10 ), f.cod_fase ) AS cod_fase 
	, SUM(IF ( COUNT( f.cod_fase ) = SUM( IF ( a.avance = 100, 1, 0 )), 1, 0 )) over w AS avance_fase
	, fe.id_tipo_equipo
	, ue.id_contrato_unidad
	, fa.id_fase_tipo_equipo
	, fa.id_unidad_equipo
	, LPAD( fe.orden, 2, '0' ) AS orden 
	, COUNT( f.cod_fase ) over w AS cuenta_fase 	
		
	FROM DodoM_norravex_avances_equipos as a
	LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_fase_aplicada=a.id_fase_aplicada and fa.f_eliminar IS NULL AND fa.f_anular IS NULL 
	LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo and fe.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase and f.f_eliminar IS NULL
	LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=fa.id_unidad_equipo AND ue.f_eliminar IS NULL
	WHERE
	a.f_eliminar IS NULL AND a.f_anular IS NULL AND
	ue.id_contrato_unidad IN ( " & tipos_equipo & " ) AND 
	fe.id_tipo_equipo IN ( " & ID_tipos_equipos & " ) AND fe.id_asunto = " & _asunto & " AND 
	fa.id_unidad_equipo IN (SELECT DISTINCT p.id_unidad_equipo FROM DodoM_norravex_equipos_ots_produccion as p LEFT JOIN DodoM_ots as o on o.id_ot=p.id_ot WHERE o.ot_tnp = 'Ot' AND o.f_eliminar IS NULL)
	GROUP BY 
	fe.id_tipo_equipo
	, fa.id_unidad_equipo
	, ue.id_contrato_unidad
	window w AS ( PARTITION BY ue.id_contrato_unidad, fe.id_tipo_equipo ) 
	ORDER BY fa.id_unidad_equipo ) as e
	LEFT JOIN (SELECT u.id_unidad, u.cod_unidad, c.id_contrato_unidad FROM DodoM_norravex_unidad as u LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_unidad=u.id_unidad) as u on u.id_contrato_unidad=e.id_contrato_unidad
	
	GROUP BY
	e.id_tipo_equipo
	, e.id_contrato_unidad

	ORDER BY 
	e.id_tipo_equipo ASC 
	,u.cod_unidad ASC;")
                End If

                Dim ds_totals As New DataSet
                ds_totals.Tables.Add(dt_aux)
                ' These sets take the same dstotales_ names as the ones in ds_totales but are kept
                ' in a separate list.
                ds_totals.DataSetName = "dstotales_" & ID_tipos_equipos.Replace(",", "_")
                If Not ds_dpto.Contains(ds_totals) Then
                    ds_dpto.Add(ds_totals)
                End If
            Next

            ' Fourth pass: one weighted progress fraction per type row.
            Dim ds_avances_equipo As New List(Of DataSet)
            For Each row As Object In dt.Rows
                Dim ID_tipos_equipos As String = row("id_tipo_equipo")
                If ID_tipos_equipos = 14 Or ID_tipos_equipos = 18 Then
                    ID_tipos_equipos = "14,18"
                End If
                Dim dt_aux As New DataTable
                ' Each phase's progress is weighted by its share of the equipment's total phase
                ' weight. With weights 0.25 and 0.75 (25 and 75 after the * 100) and progress 100
                ' and 40, the equipment scores 25 + 30 = 55. The outer SUM divided by the count of
                ' distinct equipment averages these scores, so 55 and 45 give 50, and the final /
                ' 100 gives 0.5. Only equipment on an OT with ot_tnp = 'Ot' for a subject sharing
                ' the selection process counts.
                dt_aux = fc.Consulta_datatable(
                    "SELECT 
				e.id_tipo_equipo
				, ROUND(SUM(e.avance_equipo) / (COUNT(DISTINCT e.id_unidad_equipo)), 3) / 100 as avance
FROM (
				SELECT 
								re.id_tipo_equipo
                                , e.id_unidad_equipo
								, re.cod_equipo
								, u.cod_unidad
								, LPAD(fe.orden, 2, '0') as orden
								, CONCAT('[', LPAD(fe.orden, 2, '0'), ']', char(10), f.cod_fase) as cod_fase
								, a.avance
								, fe.peso * 100 as peso
								, SUM(fe.peso * 100) over w2 as peso_equipo
								, ROUND(a.avance * fe.peso * 100 / SUM(fe.peso * 100) over w2 , 3) as avance_equipo
								
								FROM DodoM_norravex_unidad_equipo as e 
				LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
				LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_unidad_equipo=e.id_unidad_equipo and fa.f_eliminar IS NULL AND fa.f_anular IS NULL 
				LEFT JOIN DodoM_norravex_avances_equipos as a on a.id_fase_aplicada=fa.id_fase_aplicada and a.f_eliminar IS NULL AND a.f_anular IS NULL 
				LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo
				LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase
				LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=e.id_contrato_unidad and cu.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad and u.f_eliminar IS NULL
                LEFT JOIN DodoM_norravex_equipos_ots_produccion as rp on rp.id_unidad_equipo=e.id_unidad_equipo AND rp.f_eliminar IS NULL
                LEFT JOIN DodoM_ots as o on o.id_ot=rp.id_ot
				WHERE e.f_eliminar IS NULL AND e.f_anular IS NULL 
                AND fe.id_asunto = " & _asunto & "
				AND e.id_contrato_unidad IN (" & tipos_equipo & ") 
				AND re.id_tipo_equipo IN (" & ID_tipos_equipos & ") 
                AND e.id_unidad_equipo IN (SELECT u.id_unidad_equipo FROM DodoM_ots as o
LEFT JOIN DodoM_norravex_equipos_ots_produccion as e on e.id_ot=o.id_ot
LEFT JOIN DodoM_norravex_unidad_equipo as u on u.id_unidad_equipo=e.id_unidad_equipo
WHERE o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion IN (SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto =" & _asunto & ")))
				AND o.ot_tnp = 'Ot' AND fa.id_fase_aplicada IN (SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL)
				GROUP BY e.id_unidad_equipo, f.cod_fase
				window w2 as (PARTITION BY e.id_unidad_equipo)
				ORDER BY e.id_equipo
		) as e ;")
                Dim ds_avance_equipo As New DataSet
                ds_avance_equipo.Tables.Add(dt_aux)
                ds_avance_equipo.DataSetName = "dstotales_" & ID_tipos_equipos.Replace(",", "_")
                If Not ds_avances_equipo.Contains(ds_avance_equipo) Then
                    ds_avances_equipo.Add(ds_avance_equipo)
                End If
            Next

            Dim dt_averia As New DataTable
            ' Sets a session variable in the same batch, then uses a CTE that scores each unit
            ' equipment of this subject's own contract units with the same weighted rule, on a
            ' 0-100 scale. Only the highest num_rev of each id_tnp is read. Accepted hours are
            ' hours times progress / 100 when the state is 3: 10 hours at 60 give 6 accepted and 4
            ' pending. In any other state all 10 hours are pending, and an equipment with no score
            ' adds nothing to the accepted hours.
            dt_averia = fc.Consulta_datatable(
                            "SET @id_asunto:=" & _asunto & ";

WITH a as (
SELECT 
				e.id_unidad_equipo
				, ROUND(SUM(e.avance_equipo) / (COUNT(DISTINCT e.id_unidad_equipo)), 3) as avance
FROM (
				SELECT  
								e.id_unidad_equipo
								, a.avance
								, fe.peso * 100 as peso
								, SUM(fe.peso * 100) over w2 as peso_equipo
								, ROUND(a.avance * fe.peso * 100 / SUM(fe.peso * 100) over w2 , 3) as avance_equipo
								
								FROM DodoM_norravex_unidad_equipo as e 
				LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
				LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_unidad_equipo=e.id_unidad_equipo and fa.f_eliminar IS NULL AND fa.f_anular IS NULL 
				LEFT JOIN DodoM_norravex_avances_equipos as a on a.id_fase_aplicada=fa.id_fase_aplicada and a.f_eliminar IS NULL AND a.f_anular IS NULL 
				LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo
				LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase
				LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=e.id_contrato_unidad and cu.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad and u.f_eliminar IS NULL
				WHERE e.f_eliminar IS NULL AND e.f_anular IS NULL 
				AND fe.id_asunto = " & _asunto & "
                AND e.id_contrato_unidad IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE f_eliminar IS NULL AND id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @id_asunto))
				AND re.id_tipo_equipo IN (SELECT id_tipo_equipo FROM DodoM_norravex_tipo_equipo WHERE f_eliminar IS NULL) 
				AND fa.id_fase_aplicada IN (SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL)
				GROUP BY e.id_unidad_equipo, f.cod_fase
				window w2 as (PARTITION BY e.id_unidad_equipo)
				ORDER BY e.id_equipo
		) as e 
		GROUP BY e.id_unidad_equipo)


SELECT 
sum(h.horas) as horas
, sum(IF(e.id_ot_tnp_t_estado = 3, (h.horas * a.avance/100), 0)) as horas_ejecutadas_y_aceptadas
, sum(h.horas) - sum(IF(e.id_ot_tnp_t_estado = 3, (h.horas * a.avance/100), 0)) as horas_ejecutadas_pendientes_de_aceptar

FROM DodoM_ots_tnps_valoracion_revision as r

LEFT JOIN DodoM_ots_tnps as t on t.id_tnp=r.id_tnp
LEFT JOIN DodoM_ots_tnps_valoracion_lineas as l on l.id_tnp_valoracion_revision=r.id_tnp_valoracion_revision and l.f_eliminar IS NULL
LEFT JOIN DodoM_ots as o on o.id_ot=t.id_ot AND o.f_eliminar IS NULL
LEFT JOIN DodoM_ots_tnps_valoracion_revision_estados as e on e.id_tnp_valoracion_revision=r.id_tnp_valoracion_revision
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot
LEFT JOIN DodoM_norravex_equipos_ots_produccion as eo on eo.id_ot=o.id_ot
LEFT JOIN DodoM_norravex_unidad_equipo as ue on ue.id_unidad_equipo=eo.id_unidad_equipo
LEFT JOIN DodoM_norravex_equipos as eq on eq.id_equipo=ue.id_equipo
LEFT JOIN DodoM_temporal_horas_tnps as h on h.id_tnp_valoracion_revision=r.id_tnp_valoracion_revision
LEFT JOIN a on a.id_unidad_equipo=ue.id_unidad_equipo
WHERE o.id_asunto IN (@id_asunto) AND r.num_rev = (SELECT MAX(num_rev) FROM DodoM_ots_tnps_valoracion_revision WHERE id_tnp=r.id_tnp);")
            Dim ds_averia As New DataSet
            ds_averia.Tables.Add(dt_averia)

            Dim dt_horas As New DataTable
            ' Clocked hours from the clock-in history for every sub-subject whose subject shares a
            ' selection process with this one, split by the d_i code of the employee's post.
            ' Employees without a post row fall under 'D' through IFNULL, and grouping on the
            ' alias merges them with the real 'D' rows.
            dt_horas = fc.Consulta_datatable(
"SELECT
sum(d.horas) as horas,
IFNULL(f.d_i, 'D') as MOD_I
FROM historico_picajes as hp
LEFT JOIN historico_contratos as c on c.id_historico_contrato=hp.id_historico_contrato
LEFT JOIN subasuntos as s on s.id_subasunto=hp.id_subasunto
LEFT JOIN empleados as e on e.cod_empleado=c.cod_empleado
LEFT JOIN desglose_picaje as d on d.id_historico_picaje=hp.id_hist_picaje 
LEFT JOIN excel_empleados_categoria_superior as ec on ec.id_empleado=e.cod_empleado
LEFT JOIN fr_puestos as f on f.id_puesto=ec.id_puesto
WHERE s.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion IN (SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto =" & _asunto & "))
GROUP BY MOD_I;")
            ' Both totals stay 0, the Decimal default, when their group is missing; rows with any
            ' other code are ignored.
            Dim horas_d, horas_i As Decimal
            For Each row As Object In dt_horas.Rows
                If row("MOD_I") = "I" Then
                    horas_i = row("horas")
                ElseIf row("MOD_I") = "D" Then
                    horas_d = row("horas")
                End If
            Next
            Dim dt_teorico As New DataTable
            ' Planned progress dated up to one day before the current moment; this table is not
            ' filtered by subject.
            dt_teorico = fc.Consulta_datatable("SELECT sum(avance) as avance_teorico FROM DodoM_tmp_avances_planificados WHERE f_avance <= ADDDATE(Now(), -1);")
            Dim avance_teorico As Decimal
            For Each row As Object In dt_teorico.Rows
                ' Turns the sum into a fraction on the same scale as the weighted progress, so
                ' 42.5 becomes 0.425. If no planned row qualifies, SUM returns NULL and the planned
                ' progress counts as 0.
                avance_teorico = If(IsDBNull(row("avance_teorico")), 0, row("avance_teorico") / 100)
            Next

            ' Hands over the folder prepared in Load, the report name, the four lists in the order
            ' they were built above, the hours DataSet, the two hour totals and the planned
            ' fraction.
            fe.excel_resumen_produccion(_ruta, Nombre_informe, ds_lista, ds_totales, ds_dpto, ds_avances_equipo, ds_averia, horas_i, horas_d, avance_teorico)
        End If
    End Sub
End Class
