' Lets a user run schedule calculations for one matter (asunto) with different criteria, keep each
' result in memory under a label, and then export, delete or compare the stored runs. On load the
' form titles itself, ensures an output folder and builds a grid of selectable dataset tables.
' Each calculation stores its DataSet in ejecuciones and its criteria in list_opciones under the
' same label, and redraws one column per run in SC_opciones.Panel2. The export, delete and compare
' handlers all find that redrawn grid by the name tlp_datos_opciones and treat a row-0 button with
' Tag 1 as a selected run. ObtenerPeriodo turns dates into day, ISO-week or month labels for
' GenerarTablaGantt, and PintarGantt colours its "X" cells.
Imports System.IO
Imports System.Text
Public Class Cronograma

    ''' <summary>
    ''' Stored as given and passed on to every Funciones, Funciones_crear_tlp and Formatos_Excel
    ''' instance this form creates.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Set in Cronograma_Load to the output folder with a trailing backslash, so file names can be
    ''' appended directly in generar_excel.
    ''' </summary>
    Public _ruta As String = ""
    Public formllamador As Form
    Public id_isometrico As Integer
    Public id_union As Integer
    ''' <summary>
    ''' Shadowed by the local orden inside bt_calcular_Click's renaming loop.
    ''' </summary>
    Public orden As Integer = 0
    Dim asunto_txt As String
    ''' <summary>
    ''' Calculated DataSets keyed by the run label; kept in step with list_opciones, whose entries
    ''' carry the same label under "etiqueta".
    ''' </summary>
    Public ejecuciones As New Dictionary(Of String, DataSet)()
    Private gestor As New GestorEjecuciones
    ''' <summary>
    ''' One Hashtable of criteria per calculated run, in creation order, which is also the column
    ''' order in the options grid.
    ''' </summary>
    Private list_opciones As New List(Of Hashtable)

    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' asunto arrives as text and is converted to Integer when assigned to _asunto, so it must hold
    ''' a number.
    ''' </summary>
    Sub New(ByVal asunto As String, ByVal auth_id As String, ByVal id_cliente As String)
        InitializeComponent()
        Me._asunto = asunto
        Me._auth_id = auth_id
        Me._id_cliente = id_cliente
    End Sub

    Private Sub Cronograma_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        asunto_txt = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = "Cronograma Asunto " & asunto_txt

        ' The folder is created on first use; crear_directorio returns it with a trailing
        ' backslash.
        _ruta = crear_directorio("C:\Solvirel_dodom\Cronograma")

        Dim sql As String = "SELECT indice as id, cod_tabla as cod FROM DodoM_tablas_dataset
WHERE dataset_principal = 'cronograma';"

        funciones.Consulta_datatable(sql)
        Dim tlp_tablas_dataset As New TableLayoutPanel

        tlp_tablas_dataset = funciones_tlp.generar_tlp_completo_sin_acciones("1", 35, 11, 1, sql, 2, "tlp_tablas_dataset", 30, 12, sql)
        ' 2. Buscar sin usar Where ni lambda


        Dim tab As New TableLayoutPanel

        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_tablas_dataset)
            If ctrl.Tag = "BTT" Then
                tab = ctrl
            End If

        Next
        ' The dataset-table grid is placed in gb_tablas_dataset, where generar_excel later finds
        ' it by its "BTT" tag.
        Me.gb_tablas_dataset.Controls.Add(tlp_tablas_dataset)


        Dim tooltip As New ToolTip

        ' Each button in the group gets its own text as tooltip.
        For Each ctrl In funciones.ObtenerControles(Of Button)(gb_tablas_dataset)
            Dim boton As New Button
            boton = ctrl
            tooltip.SetToolTip(boton, boton.Text)
        Next


    End Sub
    ''' <summary>
    ''' Creates the folder only if missing, then returns the path with "\" appended; an existing
    ''' folder is left untouched.
    ''' </summary>
    Private Function crear_directorio(Ruta As String) As String
        If Not Directory.Exists(Ruta) Then
            Directory.CreateDirectory(Ruta)
        End If

        crear_directorio = Ruta & "\"

    End Function
    ''' <summary>
    ''' Wraps funciones.Ejecutar_Cronograma, adding the form's _asunto; callers in this form pass
    ''' dates as yyyy-MM-dd text, converted implicitly to DateTime.
    ''' </summary>
    Public Function Obtener_cronograma(procedimiento As String, fechaIni As DateTime, fechaFin As DateTime, ratioSpool As Double, ratioSoportes As Double, tipoPeriodo As String, tipoSoporte As String, continuidad As String, soportes_tramo As String, zona_liberada As String) As DataSet
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ds As New DataSet
        ds = funciones.Ejecutar_Cronograma(procedimiento, _asunto, fechaIni, fechaFin, ratioSpool, ratioSoportes, tipoPeriodo, tipoSoporte, continuidad, soportes_tramo, zona_liberada)
        Return ds
    End Function

    Private Sub bt_calcular_Click(sender As Object, e As EventArgs) Handles bt_calcular.Click
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim ds As New DataSet
        Dim fecha_ini As String = Me.dtp_inicio.Value.ToString("yyyy-MM-dd")
        Dim fecha_fin As String = Me.dtp_fin.Value.ToString("yyyy-MM-dd")
        ' The numeric boxes hold percentages; dividing by 100 and rounding to two decimals gives
        ' the ratio, e.g. 37 becomes 0.37.
        Dim ratio_spools As Decimal = Decimal.Parse(Math.Round(Me.nud_spools.Value / 100, 2))
        Dim ratio_soportes As Decimal = Decimal.Parse(Math.Round(Me.nud_soportes.Value / 100, 2))
        ' Each radio panel must have a checked button: with none, FirstOrDefault returns Nothing
        ' and reading AccessibleName throws.
        Dim tipo_soporte As String = Me.tlp_soportes.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked).AccessibleName
        Dim tipo_periodo As String = Me.tlp_periodo.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked).AccessibleName
        Dim procedimiento As String = "cf_cronograma_isometricos_continuidad"
        Dim nombre As String = "cronograma_" & fecha_ini & "_" & fecha_fin & "_"
        Dim sufijo_periodo As String = "CR"
        Dim sufijo_punto_fijo As String = "NO"
        ' The fixed-point option swaps the stored procedure and marks the run "PF" instead of
        ' "CR".
        If Me.ck_punto_fijo.Checked Then
            procedimiento = "cf_cronograma_isometricos_continuidad_punto_fijo"
            nombre = "cronograma_pf_" & fecha_ini & "_"
            sufijo_periodo = "PF"
            sufijo_punto_fijo = "SI"
        End If
        Dim sufijo_continuidad As String = "CON"
        If Not Me.ck_continuidad.Checked Then
            sufijo_continuidad = "SIN"
        End If
        Dim sufijo_soportes_tramo As String = "NO"
        If Me.ck_soporte_vinc.Checked Then
            sufijo_soportes_tramo = "SI"
        End If
        Dim sufijo_zonas_liberada As String = "SI"
        If Not Me.ck_restricciones.Checked Then
            sufijo_zonas_liberada = "NO"
        End If
        Dim porc_spools As Integer = Convert.ToInt32(Me.nud_spools.Value)
        Dim porc_soportes As Integer = Convert.ToInt32(Me.nud_soportes.Value)
        ' The label joins every criterion, e.g. CR_CON_NO_SI_<soporte>_<periodo>_80_60_ plus the
        ' start date as yyyyMMdd; the end date is not part of it, so two runs differing only in
        ' end date get the same label.
        Dim etiqueta = sufijo_periodo & "_" & sufijo_continuidad & "_" & sufijo_soportes_tramo & "_" & sufijo_zonas_liberada & "_" & tipo_soporte & "_" & tipo_periodo & "_" & porc_spools & "_" & porc_soportes & "_" & fecha_ini.Replace("-", "")

        ' Definir elemento nuevo
        Dim nuevoElemento As New Hashtable From {
    {"etiqueta", etiqueta},
    {"periodo", sufijo_periodo},
    {"esPuntoFijo", sufijo_punto_fijo},
    {"fechaIni", fecha_ini},
    {"fechaFin", fecha_fin},
    {"continuidad", sufijo_continuidad},
    {"soportes_tramo", sufijo_soportes_tramo},
    {"zona_liberada", sufijo_zonas_liberada},
    {"tipoSoporte", tipo_soporte},
    {"tipoPeriodo", tipo_periodo},
    {"porc_spools", porc_spools},
    {"porc_soportes", porc_soportes}
}

        ' Validar existencia de opción con misma etiqueta
        For Each tabla In list_opciones
            ' Only the "etiqueta" entry of each stored option is compared; on a mismatch the inner
            ' loop exits and the next option is checked, and a match cancels the whole
            ' calculation.
            For Each dato As DictionaryEntry In tabla
                If dato.Key = "etiqueta" Then
                    If dato.Value = etiqueta Then
                        MsgBox("Esta opcion ya está creada. Proceso cancelado")
                        Exit Sub
                    Else
                        Exit For
                    End If
                End If
            Next
        Next

        ' Ejecutar datos
        ds = Obtener_cronograma(procedimiento, fecha_ini, fecha_fin, ratio_spools, ratio_soportes, tipo_periodo, tipo_soporte, sufijo_continuidad, sufijo_soportes_tramo, sufijo_zonas_liberada)

        ' Fewer than 14 tables is read as an empty result; the renaming below addresses tables by
        ' index, so it needs the full set.
        If ds.Tables.Count < 14 Then
            MsgBox("Los criterios utilizados en la consulta no devuelve resultados. Proceso cancelado")
            Exit Sub
        End If

        ' Renombrar tablas
        Dim dt As New DataTable
        ' The same DodoM_tablas_dataset rows used on load give each table position (indice) its
        ' code, so tables can later be selected by code in the export.
        dt = funciones.Consulta_datatable("SELECT id_tabla, cod_tabla, indice FROM DodoM_tablas_dataset WHERE dataset_principal = 'cronograma';")
        For Each row In dt.Rows
            Dim cod_tabla As String = row("cod_tabla")
            Dim orden As Integer = CInt(row("indice"))
            ' Each indice must be a valid table position in ds, otherwise this indexing throws.
            ds.Tables(orden).TableName = cod_tabla
        Next

        ' Criteria and DataSet are stored only after the result has passed the checks, under the
        ' same label.
        list_opciones.Add(nuevoElemento)
        gestor.Agregar(ejecuciones, etiqueta, ds)

        ' Limpiar y regenerar tabla visual
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel2)
            ' Panel2 is emptied of option grids before the rebuilt one is added, so only one
            ' tlp_datos_opciones is there for the other handlers to find.
            SC_opciones.Panel2.Controls.Remove(ctrl)
        Next

        Dim tlp_opciones As New TableLayoutPanel
        ' Rebuilt from the full list, so every stored run, old and new, gets its column back.
        tlp_opciones = rellenar_opciones(list_opciones)
        SC_opciones.Panel2.Controls.Add(tlp_opciones)

        MsgBox("Proceso Concluido")
    End Sub

    ''' <summary>
    ''' Writes a semicolon-separated file in UTF-8, overwriting any existing file; the first line
    ''' holds the column names.
    ''' </summary>
    Public Sub ExportarDataTableCSV(dt As DataTable, ruta As String)
        Using sw As New StreamWriter(ruta, False, Encoding.UTF8)
            ' Encabezados
            Dim columnNames = dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)
            sw.WriteLine(String.Join(";", columnNames))

            ' Filas
            For Each row As DataRow In dt.Rows
                ' Each cell uses ToString, so DBNull cells become empty fields and values are
                ' written unquoted.
                Dim values = row.ItemArray.Select(Function(c) c.ToString())
                sw.WriteLine(String.Join(";", values))
            Next
        End Using
    End Sub


    ''' <summary>
    ''' Builds one row per isometric and one column per distinct period; cells of periods in which
    ''' that isometric has a fecha_ejecucion get "X", the rest stay DBNull. dt must have columns
    ''' fecha_ejecucion and id_isometrico.
    ''' </summary>
    Public Function GenerarTablaGantt(dt As DataTable, tipoPeriodo As String) As DataTable
        Dim result As New DataTable()
        result.Columns.Add("Isometrico")

        ' Obtener los periodos distintos
        Dim periodos As List(Of String) = (From r In dt.AsEnumerable()
                                           Select ObtenerPeriodo(CDate(r("fecha_ejecucion")), tipoPeriodo)).Distinct().OrderBy(Function(p) p).ToList()

        For Each p In periodos
            result.Columns.Add(p)
        Next

        ' Por cada isométrico
        For Each grupo In dt.AsEnumerable().GroupBy(Function(r) r("id_isometrico").ToString())
            Dim fila = result.NewRow()
            fila("Isometrico") = grupo.Key

            For Each r In grupo
                Dim periodo = ObtenerPeriodo(CDate(r("fecha_ejecucion")), tipoPeriodo)
                fila(periodo) = "X" ' marcador de ejecución
            Next

            result.Rows.Add(fila)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Maps a date to a period label by tipo: "D" day, "S" week, "M" month; any other value gives
    ''' the current culture's short date.
    ''' </summary>
    Private Function ObtenerPeriodo(fecha As Date, tipo As String) As String
        Select Case tipo
            Case "D" : Return fecha.ToString("yyyy-MM-dd")
            Case "S"
                ' Weeks start on Monday and the first week has at least four days. Each date is
                ' labelled by the Thursday of its week, so the year is the one that week belongs to.
                Dim jueves As Date = fecha.AddDays(3 - ((CInt(fecha.DayOfWeek) + 6) Mod 7))
                Dim semana As Integer = System.Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(
                jueves, System.Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
                ' Uses the Thursday's year, so a date at the very end of December may get the next
                ' year's week 01.
                Return jueves.Year & "-" & semana.ToString("00")
            Case "M" : Return fecha.ToString("yyyy-MM")
            Case Else : Return fecha.ToShortDateString()
        End Select
    End Function

    ''' <summary>
    ''' Every cell is painted, the Isometrico column included; only cells whose value is exactly "X"
    ''' turn green.
    ''' </summary>
    Private Sub PintarGantt(dgv As DataGridView)
        For Each row As DataGridViewRow In dgv.Rows
            For Each cell As DataGridViewCell In row.Cells
                If cell.Value IsNot Nothing AndAlso cell.Value.ToString() = "X" Then
                    cell.Style.BackColor = Color.Green
                Else
                    cell.Style.BackColor = Color.White
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the options grid: one column per stored run and a fixed row for each criterion, with
    ''' the label button in row 0.
    ''' </summary>
    Private Function rellenar_opciones(list_opciones As List(Of Hashtable)) As TableLayoutPanel
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)


        Dim tlp_opciones As New TableLayoutPanel
        ' The Panel1 grid named tlp_opciones serves only as a template for row height; its first
        ' row height is reused for every row here.
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel1)
            If ctrl.Name = "tlp_opciones" Then
                tlp_opciones = ctrl
            End If
        Next

        Dim alto_rows As Integer = tlp_opciones.GetRowHeights()(0)
        Dim columnas As Integer = list_opciones.Count
        ' At least five columns are created even with fewer runs, so the grid keeps a minimum
        ' width.
        If columnas < 5 Then columnas = 5


        Dim tlp_datos_opciones As TableLayoutPanel = funciones.crear_tlp(columnas, 11, "tlp_datos_opciones", 1)
        ' columnas is at least 5 after the clamp, so this always runs and every column is fixed at
        ' 90 pixels with scrolling.
        If columnas > 4 Then
            tlp_datos_opciones.AutoScroll = True
            tlp_datos_opciones.ColumnStyles.Clear()
            For columna = 0 To tlp_datos_opciones.ColumnCount - 1
                tlp_datos_opciones.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
            Next
            tlp_datos_opciones.RowStyles.Clear()
            For filas = 0 To tlp_datos_opciones.RowCount - 1
                tlp_datos_opciones.RowStyles.Add(New RowStyle(SizeType.Absolute, alto_rows))
            Next
        End If


        ' creación de datos_opciones
        Dim row As Integer = 1
        ' col advances once per run, putting each run in its own column; row only feeds the button
        ' names.
        Dim col As Integer = 0
        Dim tot As Integer = 0
        Dim tamaño_fuente As Integer = 8

        For tot_opciones = 0 To list_opciones.Count - 1
            Dim hash As Hashtable = list_opciones(tot_opciones)

            Dim periodo_val As Object = hash("periodo")
            ' Missing or DBNull values become an empty string rather than throwing.
            Dim periodo As String = If(periodo_val IsNot Nothing AndAlso Not IsDBNull(periodo_val), periodo_val.ToString().Trim(), "")

            Dim etiqueta_val As Object = hash("etiqueta")
            Dim etiqueta As String = If(etiqueta_val IsNot Nothing AndAlso Not IsDBNull(etiqueta_val), Convert.ToString(etiqueta_val), "")

            ' Read before the loop so the fechafin case can hide the end date of fixed-point runs
            ' regardless of Hashtable enumeration order.
            Dim espuntofijo As String = hash("esPuntoFijo")

            For Each kvp As DictionaryEntry In hash
                ' Keys are compared lowercased, so "fechaIni" matches "fechaini"; the grid row
                ' comes from tot, not from the order the Hashtable yields.
                Dim clave As String = Convert.ToString(kvp.Key).ToLowerInvariant()
                Dim bt As New Button

                Select Case clave
                    Case "etiqueta"
                        ' The label button is the selectable one: its AccessibleName carries the
                        ' run label that the export, delete and compare handlers read back.
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, row, 0, 1)
                        bt.AccessibleName = kvp.Value
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Bold)
                        AddHandler bt.Click, AddressOf funciones.seleccionar_boton_tlp
                        tot = 0
                    Case "periodo"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)

                        tot = 1
                    Case "espuntofijo"
                        ' The fixed-point flag gets no row of its own; it only affects how
                        ' fechafin is shown.
                        Continue For
                    Case "fechaini"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 2
                    Case "fechafin"
                        ' For fixed-point runs the end date is shown blank while still passed as
                        ' the second value.
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, If(espuntofijo = "SI", "", kvp.Value), kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 3
                    Case "continuidad"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 4
                    Case "soportes_tramo"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 5
                    Case "zona_liberada"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 6
                    Case "tiposoporte"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 7
                    Case "tipoperiodo"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 8
                    Case "porc_spools"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 9
                    Case "porc_soportes"
                        bt = funciones.crear_cuadro_herramienta(5, "bt_" & kvp.Key & row, kvp.Value, kvp.Value, 0)
                        bt.Font = New Font("arial", tamaño_fuente, FontStyle.Regular)
                        tot = 10
                    Case Else
                        ' Any unexpected key is skipped, so it takes no cell.
                        Continue For
                End Select
                bt.Margin = New Padding(0)
                bt.Padding = New Padding(0)
                ' Rows 0 to 10 each hold one criterion; a run's column is col.
                tlp_datos_opciones.Controls.Add(bt, col, tot)

            Next
            row += 1
            col += 1

        Next

        Return tlp_datos_opciones

    End Function


    ''' <summary>
    ''' Exports each selected run to its own .xlsx file, keeping only the dataset tables selected in
    ''' gb_tablas_dataset.
    ''' </summary>
    Private Sub generar_excel(sender As Object, e As EventArgs) Handles bt_excel.Click

        ' Guardar en ubicación predeterminada
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_datos_opciones As New TableLayoutPanel
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel2)
            If ctrl.Name = "tlp_datos_opciones" Then
                tlp_datos_opciones = ctrl
            End If
        Next

        'ver accessible name de botones tlp opciones seleccionados y guardarlos en lista_opciones
        Dim lista_opciones As New List(Of String)
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_datos_opciones)
            Dim bt_ As New Button
            Dim cellPos As TableLayoutPanelCellPosition = tlp_datos_opciones.GetPositionFromControl(ctrl)


            ' A run counts as selected when its row-0 label button has Tag 1.
            If cellPos.Row = 0 AndAlso ctrl.Tag = 1 Then
                bt_ = ctrl
                lista_opciones.Add(bt_.AccessibleName)

            End If
        Next

        Dim tlp_tablas_dataset As New TableLayoutPanel
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(Me.gb_tablas_dataset)
            ' The dataset-table grid added on load is recognised by its "BTT" tag.
            If ctrl.Tag = "BTT" Then
                tlp_tablas_dataset = ctrl
            End If
        Next

        'rellenar lista_usar con ids de las datasets a usar
        Dim lista_usar As New List(Of String)

        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_tablas_dataset)
            Dim bt_ As New Button
            If ctrl.Tag = 1 Then
                bt_ = ctrl
                ' The selected button's text is turned into a table id by funciones.id_dato; these
                ' ids decide which tables are kept.
                Dim id_dato As String = funciones.id_dato(bt_.Text)
                lista_usar.Add(id_dato)
            End If

        Next


        ' Nothing is exported unless at least one run and one table are selected, though the
        ' completion message still shows.
        If lista_opciones.Count > 0 And lista_usar.Count > 0 Then
            For indice = 0 To lista_opciones.Count - 1
                Dim etiqueta As String = lista_opciones(indice)
                Dim ds As New DataSet
                ' Copy duplicates the stored DataSet, so removing tables below leaves the run in
                ' ejecuciones intact.
                ds = ejecuciones(etiqueta).Copy
                ' Walking backwards keeps the remaining indexes valid while tables are removed; a
                ' table stays only if its index, compared as text, is among the selected ids.
                For tablas = ds.Tables.Count - 1 To 0 Step -1
                    If Not lista_usar.Contains(tablas) Then
                        ds.Tables.Remove(ds.Tables(tablas))
                    End If
                Next

                ' A timestamp prefix keeps repeated exports of the same run from overwriting each
                ' other; _ruta already ends with a backslash.
                Dim archivo As String = Now.ToString("yyyyMMdd-HHmmss") & "_" & etiqueta & ".xlsx"
                Dim rutaArchivo As String = _ruta & archivo

                Dim formato As Formatos_Excel = New Formatos_Excel(Me._asunto, Me._auth_id, Me._id_cliente)

                ' con una hoja simple 
                formato.ExportarDataSetAExcel(ds, rutaArchivo)

            Next
        End If
        MsgBox("Proceso Concluido")
    End Sub

    ''' <summary>
    ''' Removes each selected run from both ejecuciones and list_opciones, then rebuilds the grid so
    ''' the columns close up.
    ''' </summary>
    Private Sub btnEliminar_Click(sender As Object, e As EventArgs) Handles bt_eliminar.Click
        'recuperar opciones
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_datos_opciones As New TableLayoutPanel
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel2)
            If ctrl.Name = "tlp_datos_opciones" Then
                tlp_datos_opciones = ctrl
            End If
        Next

        Dim lista_opciones As New List(Of String)
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_datos_opciones)
            Dim bt_ As New Button
            Dim cellPos As TableLayoutPanelCellPosition = tlp_datos_opciones.GetPositionFromControl(ctrl)
            If cellPos.Row = 0 AndAlso ctrl.Tag = 1 Then
                bt_ = ctrl
                lista_opciones.Add(bt_.AccessibleName)
            End If
        Next

        For i = 0 To lista_opciones.Count - 1
            Dim etiqueta As String = lista_opciones(i)
            gestor.Eliminar(ejecuciones, etiqueta)
            ' Removes every option with the same label, keeping list_opciones in step with
            ' ejecuciones.
            list_opciones.RemoveAll(Function(opcion) CStr(opcion("etiqueta")) = etiqueta)
        Next

        ' Limpiar y regenerar tabla visual
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel2)
            SC_opciones.Panel2.Controls.Remove(ctrl)
        Next

        ' The grid is rebuilt even when nothing was selected, which simply redraws the same
        ' columns.
        tlp_datos_opciones = rellenar_opciones(list_opciones)
        SC_opciones.Panel2.Controls.Add(tlp_datos_opciones)

    End Sub

    ''' <summary>
    ''' Opens a comparison form for the selected runs, passing each label with its stored DataSet in
    ''' grid order.
    ''' </summary>
    Private Sub btnComparar_Click(sender As Object, e As EventArgs) Handles bt_comparar.Click
        Dim funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_datos_opciones As New TableLayoutPanel
        For Each ctrl In funciones.ObtenerControles(Of TableLayoutPanel)(SC_opciones.Panel2)
            If ctrl.Name = "tlp_datos_opciones" Then
                tlp_datos_opciones = ctrl
            End If
        Next


        Dim lista_opciones As New List(Of String)
        For Each ctrl In funciones.ObtenerControles(Of Button)(tlp_datos_opciones)
            Dim bt_ As New Button
            Dim cellPos As TableLayoutPanelCellPosition = tlp_datos_opciones.GetPositionFromControl(ctrl)
            If cellPos.Row = 0 AndAlso ctrl.Tag = 1 Then
                bt_ = ctrl
                lista_opciones.Add(bt_.AccessibleName)
            End If
        Next

        ' Obtener solo claves seleccionadas
        If lista_opciones.Count < 2 Then
            MessageBox.Show("Selecciona al menos dos ejecuciones para comparar.")
            Exit Sub
        End If

        Dim listaEjecuciones = New List(Of KeyValuePair(Of String, DataSet))

        For Each etiqueta As String In lista_opciones
            Dim itemstring = etiqueta.ToString
            ' Every selected label comes from a grid built from list_opciones, so it has a
            ' matching entry in ejecuciones.
            Dim parEjecucion = New KeyValuePair(Of String, DataSet)(itemstring, ejecuciones(itemstring))
            listaEjecuciones.Add(parEjecucion)
        Next

        Dim formCruzado = New FormComparadorCronograma(listaEjecuciones)
        ' Show opens the comparison form without blocking, so this form stays usable alongside it.
        formCruzado.Show()
    End Sub

End Class
