' Builds the production form's multifunction panel, whose content depends on a two-letter origin
' tag passed to crear_gb_multifuncional. That method first removes any existing gb_multifuncional,
' then asks one builder for a TableLayoutPanel: equipment tasks, a progress summary by phase,
' equipment–work order–contract line linking, or a grid built from a folder path. The builders
' that need the chosen equipment search gb_equipos for the panel tagged "BTT" and a button whose
' Tag is 1. They take the unit id and visible code from that button's label.
' InicializarCacheEquiposPanel stores a snapshot of that button panel in _equiposPanelCache, and
' label lookups use the snapshot whenever it holds the button. bt_tareas_equipo_Click shows the
' full path for tag "TE": check the selection, build the box, place it in tlp_produccion_equipos,
' then call boton_ver_tareas_equipo.
Imports MySqlConnector
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing
Imports OpenPop.Pop3.Exceptions
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

       ''' <summary>
       ''' Counts the buttons in gb_equipos whose Tag is 1 and cancels with a message as soon as a
       ''' second one appears. Having none selected is allowed and gives a box with no task area,
       ''' because nuevo_tlp_tareas_equipo adds its content only when it finds a unit id.
       ''' </summary>
       Private Sub bt_tareas_equipo_Click(sender As Object, e As EventArgs) Handles bt_tareas_equipo.Click
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim gb As New GroupBox
              Dim contador As Integer = 0
              For Each bt As Button In fu.ObtenerControles(Of Button)(gb_equipos)
                     If bt.Tag = 1 Then
                            contador = contador + 1
                            If contador > 1 Then
                                   MsgBox("Selecciona un único equipo.Proceso cancelado")
                                   Exit Sub
                            End If
                     End If
              Next
              ' crear_gb_multifuncional removes and disposes the previous multifunction box before
              ' this one is added, so repeated clicks leave only one box in the layout.
              gb = crear_gb_multifuncional("TE")
              ' The box goes at column 10, row 0 of tlp_produccion_equipos and spans 10 columns
              ' and 4 rows; boton_ver_tareas_equipo is called only after the box is in place.
              Me.tlp_produccion_equipos.Controls.Add(gb, 10, 0)
              tlp_produccion_equipos.SetColumnSpan(gb, 10)
              tlp_produccion_equipos.SetRowSpan(gb, 4)
              boton_ver_tareas_equipo()
       End Sub


       ''' <summary>
       ''' Tags "TE", "RA", "VE" and "PE" each pick a builder and a caption. Any other tag gets the
       ''' empty TableLayoutPanel created below and keeps whatever caption crear_groupbox_generico
       ''' gave the box.
       ''' </summary>
       Public Function crear_gb_multifuncional(tag_origen As String) As GroupBox
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim gb_multifuncional As New GroupBox
              For Each tlp As GroupBox In fu.ObtenerControles(Of GroupBox)(Me.tlp_produccion_equipos)
                     ' Only the first box with this name is removed. Exit For right after Remove
                     ' keeps the loop from going on after the layout's controls have changed.
                     If tlp.Name = "gb_multifuncional" Then
                            gb_multifuncional = tlp
                            Me.tlp_produccion_equipos.Controls.Remove(gb_multifuncional)
                            gb_multifuncional.Dispose()
                            Exit For
                     End If
              Next

              gb_multifuncional = fu.crear_groupbox_generico("gb_multifuncional", "", tag_origen)

              '--Creamos el tablelayoutpanel que va a contener la tabla pertinente
              Dim tlp_función As New TableLayoutPanel
              Select Case tag_origen
                     Case "TE"
                            tlp_función = nuevo_tlp_tareas_equipo(tag_origen)
                            gb_multifuncional.Text = "Tareas Equipos"
                     Case "RA"
                            tlp_función = nuevo_tlp_avances_tareas(tag_origen)
                            gb_multifuncional.Text = "Resumen Avances Por Tareas"
                     Case "VE"
                            tlp_función = nuevo_tlp_vincular_equipo_ot_linea_contrato(tag_origen)
                            gb_multifuncional.Text = "Vincular Equipos"
                     Case "PE"
                            tlp_función = nuevo_tlp_pulgadas_soldadas(tag_origen)
                            gb_multifuncional.Text = "Pulgadas Soldadas"
              End Select
              ' tlp_función is Nothing only when a builder returns Nothing, which
              ' nuevo_tlp_pulgadas_soldadas does when the folder prompt is left empty. The box is
              ' then returned with no content.
              If tlp_función IsNot Nothing Then
                     tlp_función.AutoSizeMode = AutoSizeMode.GrowAndShrink
                     gb_multifuncional.Controls.Add(tlp_función)
              End If

              Return gb_multifuncional

       End Function

       ''' <summary>
       ''' Only the first panel tagged "BTT" is searched. The inner loop has no Exit For, so if
       ''' several buttons had Tag 1 the last one would win. For example, the label "(12) EQ-01"
       ''' gives the code "EQ-01" through ExtraerCodigoVisibleEquipo, and the unit id comes from
       ''' fu.id_dato on the same label.
       ''' </summary>
       Public Function nuevo_tlp_tareas_equipo(tag_origen As String) As TableLayoutPanel
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim tlp_com_tareas_equipo As New TableLayoutPanel
              Dim id_unidad_equipo As String = ""
              Dim cod_vis_equipo As String = ""
              Dim tlp_botones2 As New TableLayoutPanel
              For Each tlp_botones As TableLayoutPanel In fu.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
                     If tlp_botones.Tag = "BTT" Then
                            tlp_botones2 = tlp_botones
                            For Each tb As Button In fu.ObtenerControles(Of Button)(tlp_botones2)
                                   If tb.Tag = 1 Then
                                          Dim equipos As Button = tb
                                          id_unidad_equipo = ObtenerIdUnidadEquipoBoton(equipos)
                                          cod_vis_equipo = ExtraerCodigoVisibleEquipo(ObtenerEtiquetaEquipoParaId(equipos))
                                   End If
                            Next
                            Exit For
                     End If
              Next


              tlp_com_tareas_equipo = fu.crear_tlp(10, 8, "tlp_tareas_equipo", 1)
              tlp_com_tareas_equipo.Tag = tag_origen


              '¿Creo los botones de vincular iso y desvincular?
              Dim bt_vincular_iso As New Button
              ' The ISO link and unlink buttons and the ISO panel are always created, but they are
              ' added only when a unit id was found. Otherwise the returned 10x8 panel stays
              ' empty.
              bt_vincular_iso = fu.crear_cuadro_herramienta(5, "bt_vincular_iso", "Vincular ISO", "Vincula el isometrico a la tarea seleccionada", 1)
              AddHandler bt_vincular_iso.Click, AddressOf boton_vincular_tarea_iso

              Dim bt_desvincular_iso As New Button
              bt_desvincular_iso = fu.crear_cuadro_herramienta(5, "bt_desvincular_iso", "", "Quita la vinculación del isométrico con la tarea seleccionada", 1)

              Dim imageName = "menos1"
              ' ResourceManager.GetObject returns Nothing for an unknown resource name, so a
              ' missing image leaves the button without a background rather than failing.
              bt_desvincular_iso.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
              bt_desvincular_iso.BackgroundImageLayout = ImageLayout.Zoom
              bt_desvincular_iso.TextImageRelation = TextImageRelation.ImageAboveText
              AddHandler bt_desvincular_iso.Click, AddressOf boton_desvincular_tarea_iso

              '¿Creamos el treeview?
              Dim tlp_iso As New TableLayoutPanel
              tlp_iso = fu.cargar_tlp_iso()

              If Not id_unidad_equipo = "" Then

                     Dim gb_tareas_equipo As New GroupBox
                     ' The group's caption is the equipment's visible code, and the unit id is
                     ' passed as the third argument; tlp_nueva_tarea also carries the unit id in
                     ' its Tag.
                     gb_tareas_equipo = fu.crear_groupbox_generico("gb_tareas", cod_vis_equipo, id_unidad_equipo)

                     Dim tlp_nueva_tarea As New TableLayoutPanel
                     tlp_nueva_tarea = fu.crear_tlp(10, 1, "tlp_crear_tareas", 1)
                     tlp_nueva_tarea.Tag = id_unidad_equipo

                     Dim tb_nueva_tarea As New TextBox
                     tb_nueva_tarea = fu.crear_cuadro_herramienta(2, "tb_tareas", "", "Introduce el nuevo equipo a crear", 1)
                     tb_nueva_tarea.Multiline = True

                     Dim bt_anadir_tarea As New Button
                     bt_anadir_tarea = fu.crear_cuadro_herramienta(5, "bt_anadir_tarea", "", "Crear una nueva tarea vinculada al equipo", 1)

                     imageName = "mas1"

                     bt_anadir_tarea.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
                     bt_anadir_tarea.BackgroundImageLayout = ImageLayout.Zoom
                     bt_anadir_tarea.TextImageRelation = TextImageRelation.ImageAboveText
                     AddHandler bt_anadir_tarea.Click, AddressOf boton_crear_tarea_equipo

                     Dim buscar_tarea As New Button
                     buscar_tarea = fu.crear_cuadro_herramienta(5, "bt_buscar_tarea", "", "Buscar tarea", 1)

                     imageName = "lupa"

                     buscar_tarea.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
                     buscar_tarea.BackgroundImageLayout = ImageLayout.Zoom
                     buscar_tarea.TextImageRelation = TextImageRelation.ImageAboveText
                     AddHandler buscar_tarea.Click, AddressOf Buscar_tarea_Click

                     Dim bt_avances_tareas As New Button
                     bt_avances_tareas = fu.crear_cuadro_herramienta(5, "bt_avance_tarea", "", "Para introducir avances por isometrico", 1)

                     imageName = "duplicar"

                     bt_avances_tareas.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
                     bt_avances_tareas.BackgroundImageLayout = ImageLayout.Zoom
                     bt_avances_tareas.TextImageRelation = TextImageRelation.ImageAboveText
                     AddHandler bt_avances_tareas.Click, AddressOf Abrir_form_desglose_produccion

                     Dim bt_tareas_fase As New Button
                     bt_tareas_fase = fu.crear_cuadro_herramienta(5, "bt_vincular_tarea_fase", "", "vincula la tarea con la fase", 1)

                     imageName = "origen1"

                     bt_tareas_fase.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
                     bt_tareas_fase.BackgroundImageLayout = ImageLayout.Zoom
                     bt_tareas_fase.TextImageRelation = TextImageRelation.ImageAboveText
                     AddHandler bt_tareas_fase.Click, AddressOf boton_vincular_tarea_fase_aplicada

                     ' Task bar layout: the text box spans columns 0–5, and the add, search,
                     ' progress and phase-link buttons sit in columns 6, 7, 8 and 9.
                     tlp_nueva_tarea.Controls.Add(bt_anadir_tarea, 6, 0)
                     tlp_nueva_tarea.Controls.Add(buscar_tarea, 7, 0)
                     tlp_nueva_tarea.Controls.Add(bt_avances_tareas, 8, 0)
                     tlp_nueva_tarea.Controls.Add(bt_tareas_fase, 9, 0)
                     tlp_nueva_tarea.Controls.Add(tb_nueva_tarea, 0, 0)
                     tlp_nueva_tarea.SetColumnSpan(tb_nueva_tarea, 6)
                     gb_tareas_equipo.Controls.Add(tlp_nueva_tarea)

                     ' Right side: link ISO in columns 7–8 of row 0, unlink in column 9, and the
                     ' ISO panel in columns 7–9, rows 1–6. The task group fills columns 0–6, rows
                     ' 0–1.
                     tlp_com_tareas_equipo.Controls.Add(bt_vincular_iso, 7, 0)
                     tlp_com_tareas_equipo.SetColumnSpan(bt_vincular_iso, 2)
                     tlp_com_tareas_equipo.Controls.Add(bt_desvincular_iso, 9, 0)
                     tlp_com_tareas_equipo.SetColumnSpan(bt_desvincular_iso, 1)

                     tlp_com_tareas_equipo.Controls.Add(tlp_iso, 7, 1)
                     tlp_com_tareas_equipo.SetColumnSpan(tlp_iso, 3)
                     tlp_com_tareas_equipo.SetRowSpan(tlp_iso, 6)
                     tlp_com_tareas_equipo.Controls.Add(gb_tareas_equipo, 0, 0)
                     tlp_com_tareas_equipo.SetColumnSpan(gb_tareas_equipo, 7)
                     tlp_com_tareas_equipo.SetRowSpan(gb_tareas_equipo, 2)
              End If


              Return tlp_com_tareas_equipo

       End Function

       ''' <summary>
       ''' Builds the panel first, then prompts for a folder. An empty answer, which is also what
       ''' InputBox returns on Cancel, makes Exit Function return Nothing and discards the panel.
       ''' Otherwise the table from RecorrersubCarpeta fills a grid spanning all 10 columns and 8
       ''' rows.
       ''' </summary>
       Public Function nuevo_tlp_pulgadas_soldadas(tag_origen As String) As TableLayoutPanel
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim tlp_pulgadas_soldadas As New TableLayoutPanel
              tlp_pulgadas_soldadas = fu.crear_tlp(10, 8, "tlp_pulgadas_soldadas", 1)
              tlp_pulgadas_soldadas.Tag = tag_origen

              Dim consulta As New DataTable
              Dim ruta_carpeta As String = InputBox("Introduce ruta ficheros")
              If ruta_carpeta.Length = 0 Then
                     Exit Function
              End If
              consulta = RecorrersubCarpeta(ruta_carpeta)


              Dim dtg_pulgadas_soldadas As New DataGridView
              dtg_pulgadas_soldadas = fu.crear_datagridview(consulta, "dtg_pulgadas_soldadas", 1, 1)

              tlp_pulgadas_soldadas.Controls.Add(dtg_pulgadas_soldadas, 0, 0)
              tlp_pulgadas_soldadas.SetColumnSpan(dtg_pulgadas_soldadas, 10)
              tlp_pulgadas_soldadas.SetRowSpan(dtg_pulgadas_soldadas, 8)

              Return tlp_pulgadas_soldadas
       End Function

       ''' <summary>
       ''' Takes the ids of the selected contract unit and equipment type buttons (Tag 1). It then
       ''' runs one multi-statement MySQL batch that builds a pivot with one column per phase of
       ''' that type and shows the result in a grid. If either list is empty, it returns the empty
       ''' panel after a message.
       ''' </summary>
       Public Function nuevo_tlp_avances_tareas(tag_origen As String) As TableLayoutPanel
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim tlp_lista_avances_tareas As New TableLayoutPanel
              tlp_lista_avances_tareas = fu.crear_tlp(10, 8, "tlp_avances_tareas", 1)
              tlp_lista_avances_tareas.Tag = tag_origen

              Dim lista_avance_tareas As New DataTable

              'buscamos el id de la linea de contrato
              Dim lista_unidad_contrato As New List(Of String)
              For Each gb As Button In fu.ObtenerControles(Of Button)(Me.gb_unidad_contrato)
                     Dim bt_lin_co As New Button
                     bt_lin_co = gb
                     If bt_lin_co.Tag = 1 Then
                            ' fu.id_dato derives the id from the button's text; the list holds
                            ' strings because they are spliced straight into the SQL text.
                            lista_unidad_contrato.Add(fu.id_dato(bt_lin_co.Text))
                     End If
              Next

              'buscamos el id del tipo de equipo
              Dim lista_tipo_equipo As New List(Of String)
              For Each gb As Button In fu.ObtenerControles(Of Button)(Me.gb_tipos_equipos)
                     Dim bt_tipo_equipo As New Button
                     bt_tipo_equipo = gb
                     If bt_tipo_equipo.Tag = 1 Then
                            lista_tipo_equipo.Add(fu.id_dato(bt_tipo_equipo.Text))
                     End If
              Next
              ' Unit and type buttons are single-choice; with none chosen the SET statements below would have no value.
              If lista_unidad_contrato.Count = 0 Or lista_tipo_equipo.Count = 0 Then
                     MsgBox("No hay datos que procesar")
                     Return tlp_lista_avances_tareas
              End If

              ' The SQL below reads b.id_fase_aplicada, b.cod_equipo, b.avance_equipo, b.cod_fase
              ' and b.avance_fase_aplicada, so this subquery must supply those columns.
              Dim Subconsulta As String = subconsulta_avances_tareas_fases()

              ' Doubled quotes in the VB literal become single double quotes in SQL. For phases
              ' SOLD and PINT, the first SELECT stores in @sql one GROUP_CONCAT(CASE WHEN
              ' b.cod_fase = "SOLD" ...) AS "SOLD" fragment per phase. The second SET puts
              ' b.id_fase_aplicada, b.cod_equipo and Av_Equipo in front, wraps the subquery as b
              ' and groups by cod_equipo. A phase value of 0.4567 then shows as 45.67 %. PREPARE
              ' and EXECUTE return this dynamic result set.
              lista_avance_tareas = fu.Consulta_datatable("SET @sql =NULL;
SET @id_contrato_unidad = " & String.Join(",", lista_unidad_contrato) & ";
SET @id_tipo_equipo =" & String.Join(",", lista_tipo_equipo) & ";
SET @id_asunto =" & _asunto & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.cod_fase = ""', a.cod_fase, '"" THEN CONCAT(ROUND(b.avance_fase_aplicada*100, 2), "" %"") ELSE NULL END) AS ""', a.cod_fase, '""' )) 

INTO @sql
FROM
	( SELECT f.cod_fase FROM DodoM_norravex_fases_tipo_equipo as fe
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
WHERE fe.f_eliminar IS NULL AND fe.id_asunto = @id_asunto AND fe.id_tipo_equipo IN (@id_tipo_equipo) ORDER BY fe.orden ASC) AS a;

	SET @sql = CONCAT( 'SELECT b.id_fase_aplicada, b.cod_equipo, CONCAT(ROUND(sum(b.avance_equipo)*100, 2), "" %"") as Av_Equipo, ',@sql, ' FROM (" & Subconsulta & ") as b GROUP BY b.cod_equipo');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")
              ' A type with no phases in the asunto leaves @sql NULL, the query fails and no grid is built.
              If lista_avance_tareas Is Nothing Then Return tlp_lista_avances_tareas


              ' The grid fills all 10 columns and 8 rows of the panel.
              Dim dtg_avances_tareas As New DataGridView
              dtg_avances_tareas = fu.crear_datagridview(lista_avance_tareas, "dtg_avances_tareas", 29, 1)

              tlp_lista_avances_tareas.Controls.Add(dtg_avances_tareas, 0, 0)
              tlp_lista_avances_tareas.SetColumnSpan(dtg_avances_tareas, 10)
              tlp_lista_avances_tareas.SetRowSpan(dtg_avances_tareas, 8)

              Return tlp_lista_avances_tareas

       End Function

       ''' <summary>
       ''' Uses the first selected equipment button in the "BTT" panel to build the linking view:
       ''' the linked equipment on the left, the work order tree with link and unlink buttons in the
       ''' middle, and contract lines with their own link and unlink buttons on the right. Without a
       ''' selected unit, every part is created but none is placed, and the panel is returned empty.
       ''' </summary>
       Public Function nuevo_tlp_vincular_equipo_ot_linea_contrato(tag_origen As String) As TableLayoutPanel
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Dim tlp_vincular_equipo_ot_linea_contrato As New TableLayoutPanel
              tlp_vincular_equipo_ot_linea_contrato = fu.crear_tlp(10, 8, "tlp_vincular_equipo_ot_linea_contrato", 1)
              tlp_vincular_equipo_ot_linea_contrato.Tag = tag_origen

              Dim id_unidad_equipo As String = ""
              Dim cod_vis_equipo As String = ""
              Dim tlp_botones2 As New TableLayoutPanel
              For Each tlp_botones As TableLayoutPanel In fu.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
                     If tlp_botones.Tag = "BTT" Then
                            tlp_botones2 = tlp_botones
                            For Each tb As Button In fu.ObtenerControles(Of Button)(tlp_botones2)
                                   If tb.Tag = 1 Then
                                          Dim equipos As Button = tb
                                          id_unidad_equipo = ObtenerIdUnidadEquipoBoton(equipos)
                                          cod_vis_equipo = ExtraerCodigoVisibleEquipo(ObtenerEtiquetaEquipoParaId(equipos))
                                          ' Unlike nuevo_tlp_tareas_equipo, this loop stops at the
                                          ' first selected button.
                                          Exit For
                                   End If
                            Next
                            Exit For
                     End If
              Next

              Dim bt_vincular_ot As New Button
              bt_vincular_ot = fu.crear_cuadro_herramienta(5, "bt_vincular_ot", "Vincular Ot", "Vincula la ot seleccionada con el equipo de referencia", 1)
              ' WinForms runs a Click's handlers in the order they were added, so the link is made
              ' before boton_ver_ot_vincula_a_equipo refreshes the view. The unlink button below
              ' uses the same order.
              AddHandler bt_vincular_ot.Click, AddressOf boton_vincular_ot_equipo
              AddHandler bt_vincular_ot.Click, AddressOf boton_ver_ot_vincula_a_equipo

              Dim bt_desvincular_ot As New Button
              bt_desvincular_ot = fu.crear_cuadro_herramienta(5, "bt_desvincular_ot", "", "Quita la vinculación de la ot seleccionada con el equipo de referencia", 1)

              Dim imageName = "menos1"
              bt_desvincular_ot.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
              bt_desvincular_ot.BackgroundImageLayout = ImageLayout.Zoom
              bt_desvincular_ot.TextImageRelation = TextImageRelation.ImageAboveText
              AddHandler bt_desvincular_ot.Click, AddressOf boton_desvincular_ot_equipo
              AddHandler bt_desvincular_ot.Click, AddressOf boton_ver_ot_vincula_a_equipo


              'Creamos el treeview que va a contener las ots
              Dim tlp_ot As New TableLayoutPanel
              ' The work order tree and the contract lines panel are loaded from fu before anyone
              ' checks whether a unit was selected.
              tlp_ot = fu.cargar_tlp_ot()

              'Creamos el botón para vincular la ot con la linea de contrato
              Dim bt_vincular_preciario As New Button
              bt_vincular_preciario = fu.crear_cuadro_herramienta(5, "bt_vincular_preciario", "Vincular Linea Contrato", "Vincula la línea seleccionada con la ot de referencia", 1)
              AddHandler bt_vincular_preciario.Click, AddressOf boton_vincular_ot_linea_preciario

              Dim bt_desvincular_preciario As New Button
              bt_desvincular_preciario = fu.crear_cuadro_herramienta(5, "bt_desvincular_preciario", "", "Quita la vinculación de la ot seleccionada con la línea de referencia", 1)

              imageName = "menos1"
              bt_desvincular_preciario.BackgroundImage = My.Resources.ResourceManager.GetObject(imageName)
              bt_desvincular_preciario.BackgroundImageLayout = ImageLayout.Zoom
              bt_desvincular_preciario.TextImageRelation = TextImageRelation.ImageAboveText
              AddHandler bt_desvincular_preciario.Click, AddressOf boton_desvincular_ot_linea_preciario

              'Creamos el tlp con las líneas
              Dim tlp_lineas_contrato As New TableLayoutPanel
              tlp_lineas_contrato = fu.cargar_tlp_lineas_contrato()

              'Si hemos seleccionado un equipo

              If Not id_unidad_equipo = "" Then

                     'Creamos el groupbox para el equipo
                     Dim gb_equipo_v As New GroupBox
                     gb_equipo_v = fu.crear_groupbox_generico("gb_equipo_v", "Equipo vinculado", 1)

                     'Creamos el botón con el equipo que hemos seleccionado antes (ya angostado)
                     Dim bt_equipo_v As New Button
                     ' The caption rebuilds the "(id) code" form that ExtraerCodigoVisibleEquipo
                     ' parses, so id 12 and code EQ-01 give "(12) EQ-01". A click runs
                     ' seleccionar_boton and then refreshes the linked work orders.
                     bt_equipo_v = fu.crear_cuadro_herramienta(5, "bt_equipo_v", "(" & id_unidad_equipo & ") " & cod_vis_equipo, 0, 1)
                     AddHandler bt_equipo_v.Click, AddressOf seleccionar_boton
                     AddHandler bt_equipo_v.Click, AddressOf boton_ver_ot_vincula_a_equipo


                     'añadimos al groupbox el componente creado y metemos el groupbox en el tlp

                     gb_equipo_v.Controls.Add(bt_equipo_v)
                     ' Layout: the equipment group in columns 0–1, rows 0–1; the work order
                     ' buttons in columns 2 and 3 of row 0 with the tree in columns 2–3, rows 1–4;
                     ' contract line buttons in columns 4–8 and 9 with the lines in columns 4–9,
                     ' rows 1–4.
                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(gb_equipo_v, 0, 0)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(gb_equipo_v, 2)
                     tlp_vincular_equipo_ot_linea_contrato.SetRowSpan(gb_equipo_v, 2)

                     'Insertamos el botón para vincular ot en la celdo 2,0
                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(bt_vincular_ot, 2, 0)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(bt_vincular_ot, 1)

                     'Insertamos el botón para desvincular la ot en la celda 3,0
                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(bt_desvincular_ot, 3, 0)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(bt_desvincular_ot, 1)

                     'Insertamos el arbol en la celda 2,1

                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(tlp_ot, 2, 1)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(tlp_ot, 2)
                     tlp_vincular_equipo_ot_linea_contrato.SetRowSpan(tlp_ot, 4)

                     'Insertamos el botón para vincular la linea de contrato con la ot
                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(bt_vincular_preciario, 4, 0)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(bt_vincular_preciario, 5)

                     'Insertamos el botón para desvincular la linea de contrato con la ot
                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(bt_desvincular_preciario, 9, 0)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(bt_desvincular_preciario, 1)


                     tlp_vincular_equipo_ot_linea_contrato.Controls.Add(tlp_lineas_contrato, 4, 1)
                     tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(tlp_lineas_contrato, 6)
                     tlp_vincular_equipo_ot_linea_contrato.SetRowSpan(tlp_lineas_contrato, 4)
              End If
              Return tlp_vincular_equipo_ot_linea_contrato
       End Function

       Private Sub buscar_equipo_Click(sender As Object, e As EventArgs)

       End Sub


       ''' <summary>
       ''' Returns the cached panel when there is one. Otherwise it searches gb_equipos depth-first
       ''' without storing the result, and returns Nothing if no panel is tagged "BTT".
       ''' </summary>
       Private Function ObtenerTlpEquiposBotones() As TableLayoutPanel
              If _equiposPanelCache IsNot Nothing AndAlso _equiposPanelCache.Tlp IsNot Nothing Then
                     Return _equiposPanelCache.Tlp
              End If

              For Each raiz As Control In gb_equipos.Controls
                     Dim encontrado = BuscarTlpEquiposBotonesRecursivo(raiz)
                     If encontrado IsNot Nothing Then
                            Return encontrado
                     End If
              Next

              Return Nothing
       End Function
       ''' <summary>
       ''' Pre-order depth-first search that returns the first TableLayoutPanel whose Tag equals
       ''' "BTT". The shared Equals gives False for a Nothing tag or a tag that is not a string, so
       ''' such panels are passed over and their children are searched.
       ''' </summary>
       Private Function BuscarTlpEquiposBotonesRecursivo(contenedor As Control) As TableLayoutPanel
              For Each hijo As Control In contenedor.Controls
                     Dim candidato As TableLayoutPanel = TryCast(hijo, TableLayoutPanel)
                     If candidato IsNot Nothing AndAlso Equals(candidato.Tag, "BTT") Then
                            Return candidato
                     End If

                     Dim desdeHijo = BuscarTlpEquiposBotonesRecursivo(hijo)
                     If desdeHijo IsNot Nothing Then
                            Return desdeHijo
                     End If
              Next

              Return Nothing
       End Function

       ''' <summary>
       ''' Stores a new snapshot of the button panel: the buttons in reading order with their cells,
       ''' their search labels, their text, font, colours and image settings, and the panel's row
       ''' count at this moment. It replaces any earlier snapshot as a whole.
       ''' </summary>
       Private Sub InicializarCacheEquiposPanel(tlp As TableLayoutPanel)
              Dim cache As New EquiposPanelCache() With {
               .Tlp = tlp,
               .Botones = New List(Of Button)(),
               .TextoBusqueda = New Dictionary(Of Button, String)(),
               .Posiciones = New Dictionary(Of Button, TableLayoutPanelCellPosition)(),
               .Visual = New Dictionary(Of Button, EquipoBotonVisualEstado)(),
               .FilasOriginales = tlp.RowCount
           }

              ' Each entry holds the button, its row and its column. GetPositionFromControl gives
              ' the cell a button actually occupies, even when it was placed automatically.
              Dim botonesConPosicion As New List(Of Tuple(Of Button, Integer, Integer))

              For Each ctrl As Control In tlp.Controls
                     Dim bt As Button = TryCast(ctrl, Button)
                     If bt Is Nothing Then Continue For

                     Dim pos = tlp.GetPositionFromControl(bt)
                     botonesConPosicion.Add(Tuple.Create(bt, pos.Row, pos.Column))
              Next

              ' Sorts by row, then by column, so buttons at (row 1, column 0), (row 0, column 2)
              ' and (row 0, column 1) are stored as (0,1), (0,2), (1,0).
              botonesConPosicion.Sort(Function(a, b)
                                          If a.Item2 <> b.Item2 Then
                                                 Return a.Item2.CompareTo(b.Item2)
                                          End If

                                          Return a.Item3.CompareTo(b.Item3)
                                      End Function)

              For Each item In botonesConPosicion
                     Dim bt As Button = item.Item1
                     cache.Botones.Add(bt)
                     ' TableLayoutPanelCellPosition takes the column first, hence Item3 before
                     ' Item2.
                     cache.Posiciones(bt) = New TableLayoutPanelCellPosition(item.Item3, item.Item2)
                     ' The label is fixed here, so later changes to a button's Text do not change
                     ' what ObtenerEtiquetaEquipoParaId returns for it.
                     cache.TextoBusqueda(bt) = ObtenerEtiquetaEquipoBoton(bt)

                     Dim visual As New EquipoBotonVisualEstado() With {
                   .Text = bt.Text,
                   .Font = bt.Font,
                   .ForeColor = bt.ForeColor,
                   .BackgroundImage = bt.BackgroundImage,
                   .BackgroundImageLayout = bt.BackgroundImageLayout,
                   .TextAlign = bt.TextAlign
               }
                     cache.Visual(bt) = visual
              Next

              ' The field is assigned only after every button is processed, so an exception part
              ' way through leaves the previous snapshot in place.
              _equiposPanelCache = cache
       End Sub

       ''' <summary>
       ''' A Name containing ")", such as "(12) EQ-01", is used as the label as it is. Otherwise the
       ''' trimmed Text is used, with a Nothing Text treated as empty.
       ''' </summary>
       Private Shared Function ObtenerEtiquetaEquipoBoton(bt As Button) As String
              If Not String.IsNullOrWhiteSpace(bt.Name) AndAlso bt.Name.Contains(")") Then
                     Return bt.Name
              End If

              Return If(bt.Text, "").Trim()
       End Function
       ''' <summary>
       ''' Prefers the label captured in the snapshot and falls back to reading the button directly
       ''' when there is no snapshot or the button is not in it.
       ''' </summary>
       Private Function ObtenerEtiquetaEquipoParaId(bt As Button) As String
              If _equiposPanelCache IsNot Nothing AndAlso _equiposPanelCache.TextoBusqueda.ContainsKey(bt) Then
                     Return _equiposPanelCache.TextoBusqueda(bt)
              End If

              Return ObtenerEtiquetaEquipoBoton(bt)
       End Function

       ''' <summary>
       ''' The unit id is whatever fu.id_dato derives from the same label that
       ''' ExtraerCodigoVisibleEquipo parses for the visible code.
       ''' </summary>
       Private Function ObtenerIdUnidadEquipoBoton(bt As Button) As String
              Dim fu As New Funciones(_asunto, _auth_id, _id_cliente)
              Return fu.id_dato(ObtenerEtiquetaEquipoParaId(bt))
       End Function
       ''' <summary>
       ''' Returns the text after the first ") ". "(12) EQ-01" has the separator at index 3, and 5
       ''' is less than 10, so the result is "EQ-01". "(12) " fails the length check and is returned
       ''' trimmed as "(12)", and a label with no separator is returned trimmed.
       ''' </summary>
       Private Shared Function ExtraerCodigoVisibleEquipo(etiqueta As String) As String
              Dim separador As Integer = etiqueta.IndexOf(") ", StringComparison.Ordinal)
              If separador >= 0 AndAlso separador + 2 < etiqueta.Length Then
                     Return etiqueta.Substring(separador + 2).Trim()
              End If

              Return If(etiqueta, "").Trim()
       End Function


End Class
