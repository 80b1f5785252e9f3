' Builds and drives the quality dossier tab of the circuit form, and also produces a visual report
' workbook and uploads it. InicializarPestanaDosierConfig builds the whole layout once and stores
' the grids, labels and buttons in form fields. CargarPanelDosierConfig later fills those fields
' for one circuit, and it builds the layout itself if the section grid does not exist yet. Grid
' styling runs only after data is bound, because it works on the generated columns. The
' collapsible emissions footer relies on the layout panel staying the first control of
' gb_dosier_config and on _emisionesExpandido mirroring its visibility.
Imports MySql.Data.MySqlClient
Imports System.Collections
Imports System.IO
Imports System.Windows.Forms
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.CustomXsn

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports NPOI

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ' ------------------------------------------------------------------------------
    ' Pestaña "Dosier PE": arbol de documentos por emision + panel de detalle
    ' ------------------------------------------------------------------------------

    Public Function Generar_informe_visual(hsh As Hashtable, rutaSalida As String) As Integer
        ' All three helpers get the same session values (_asunto, _auth_id, _id_cliente) that the
        ' rest of the form uses.
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funcion_crear As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim formatos_excel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)


        Dim cod As String = ""
        ' 1 PASO → GENERAR EXCEL
        For Each kvp As DictionaryEntry In hsh
            Select Case kvp.Key
                Case "cod_end_informe"
                    cod = kvp.Value
            End Select
        Next


        ' The workbook is built from the code, the full hashtable and the output location, and the
        ' path it returns is used by every later step.
        Dim ruta_excel As String = formatos_excel.excel_informe_visual(cod, hsh, rutaSalida)
        Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(ruta_excel)
        ' This value is handed to the GestorDocumental constructor below.
        Dim new_version_documento As Integer = 70
        Dim md5 As String = funciones.CreateMD5Sum(ruta_excel)
        System.IO.File.WriteAllBytes(ruta_excel, fileBytes)

        'Subida a Dodo
        Dim funcionessubir As New GestorDocumental(_asunto, _auth_id, _id_cliente, new_version_documento)
        ' The upload result becomes this function's return value; nothing here catches exceptions,
        ' so failures in the Excel step, the file I/O or the upload reach the caller.
        Return funcionessubir.subir_documento_solo_uploads(ruta_excel)

    End Function
    ''' <summary>
    ''' Builds the tab from scratch each time it is called, and returns at once if the host group
    ''' box does not exist.
    ''' </summary>
    Public Sub InicializarPestanaDosierConfig()
        If gb_dosier_config Is Nothing Then Exit Sub
        ' Clearing first keeps repeated calls from stacking a second layout on top of the old one.
        gb_dosier_config.Controls.Clear()
        gb_dosier_config.Text = ""
        gb_dosier_config.Padding = New Padding(0)
        gb_dosier_config.BackColor = DosierColorFondo

        ' The documentation group is taken out of whatever container held it and emptied, so it no
        ' longer shows next to the dossier layout.
        If gb_documentacion IsNot Nothing AndAlso gb_documentacion.Parent IsNot Nothing Then
            gb_documentacion.Parent.Controls.Remove(gb_documentacion)
            gb_documentacion.Controls.Clear()
        End If

        ' Four rows: a 44px header, a 38px action bar, a main area that takes the remaining
        ' height, and a 34px footer; OnToggleEmisiones resizes row index 3 later, so the row order
        ' must not change.
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Margin = New Padding(0), .Padding = New Padding(8, 6, 8, 6), .BackColor = DosierColorFondo}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' --- Cabecera del dosier: titulo + referencia + boton Actualizar.
        Dim pnlHead As New Panel() With {.Dock = DockStyle.Fill, .BackColor = DosierColorTarjeta, .Padding = New Padding(12, 6, 8, 6), .Margin = New Padding(0, 0, 0, 4)}
        AddHandler pnlHead.Paint, AddressOf PintarBordeTarjeta
        ' The title column stretches, and the fixed 96px column holds the 88px wide Actualizar
        ' button.
        Dim tlpHead As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
        tlpHead.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpHead.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        Dim pnlTitulo As New Panel() With {.Dock = DockStyle.Fill}
        _lblDosierTitulo = New Label() With {.Dock = DockStyle.Top, .Height = 18, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold), .ForeColor = DosierColorTexto, .Text = "Dosier de calidad", .TextAlign = ContentAlignment.MiddleLeft}
        _lblDosierMeta = New Label() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.25!), .ForeColor = DosierColorTextoSuave, .Text = "Seleccione un circuito.", .TextAlign = ContentAlignment.MiddleLeft}
        ' The fill label is added before the top label, so the title docks its 18px first and the
        ' meta line fills what is left under it.
        pnlTitulo.Controls.Add(_lblDosierMeta)
        pnlTitulo.Controls.Add(_lblDosierTitulo)
        tlpHead.Controls.Add(pnlTitulo, 0, 0)
        tlpHead.Controls.Add(BotonPrimario("bt_dosier_refrescar", "Actualizar", AddressOf OnDosierRefrescar, False, 88), 1, 0)
        pnlHead.Controls.Add(tlpHead)
        tlp.Controls.Add(pnlHead, 0, 0)

        ' --- Barra de acciones: generacion masiva, bloque plantilla y utilidades.
        Dim fp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 2, 0, 4), .BackColor = DosierColorFondo}
        ' The first three buttons start dossier generation; "Dosier de marcados" is wired straight
        ' to generar_dosier_calidad rather than to an On... handler.
        fp.Controls.Add(BotonPrimario("bt_dosier_completo", "Generar dosier", AddressOf OnDosierGenerarCompleto, True, 0))
        fp.Controls.Add(BotonPrimario("bt_dosier_parcial", "Generar seleccion", AddressOf OnDosierGenerarParcial, False, 0))
        fp.Controls.Add(BotonPrimario("bt_dosier_marcados", "Dosier de marcados", AddressOf generar_dosier_calidad, False, 0))
        fp.Controls.Add(SeparadorBarra())
        fp.Controls.Add(BotonMenuPlantilla())
        fp.Controls.Add(BotonPrimario("bt_dosier_mapeo_cover", "Mapeo", AddressOf OnDosierMapeoCover, False, 0))
        ' This shares OnDosierPaginaSeccion with the Pagina button in the detail panel, so both
        ' entry points behave the same.
        fp.Controls.Add(BotonPrimario("bt_dosier_pagina", "Pagina doc.", AddressOf OnDosierPaginaSeccion, False, 0))
        tlp.Controls.Add(fp, 0, 1)

        ' --- Fila principal: indice de documentos (izq.) + panel de detalle (der.).
        Dim tlpMain As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0), .BackColor = DosierColorFondo}
        ' The document index gets 62% of the width and the detail panel gets 38%.
        tlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62))
        tlpMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38))

        Dim pnlArbol As New Panel() With {.Dock = DockStyle.Fill, .BackColor = DosierColorTarjeta, .Padding = New Padding(1), .Margin = New Padding(0, 0, 4, 0)}
        AddHandler pnlArbol.Paint, AddressOf PintarBordeTarjeta
        Dim lblArbol As New Label() With {.Dock = DockStyle.Top, .Height = 26, .Padding = New Padding(10, 6, 0, 0), .Text = "DOCUMENTOS DEL INDICE", .Font = New Font("Segoe UI", 7.5!, FontStyle.Bold), .ForeColor = DosierColorTextoSuave}
        _dgvDosierSecciones = NuevoGridDosier("dgv_dosier_secciones")
        ' Every change of selection rebuilds the detail panel, which includes the change caused by
        ' the programmatic preselection in CargarPanelDosierConfig.
        AddHandler _dgvDosierSecciones.SelectionChanged, AddressOf OnDosierSeleccionCambiada
        ' Checkbox clicks are committed at once in OnDosierCeldaClick, so the bound "sel" value is
        ' updated without waiting for the cell to lose focus.
        AddHandler _dgvDosierSecciones.CellContentClick, AddressOf OnDosierCeldaClick
        ' The grid (Fill) is added before its caption (Top) so the caption keeps its 26px strip
        ' above the grid.
        pnlArbol.Controls.Add(_dgvDosierSecciones)
        pnlArbol.Controls.Add(lblArbol)
        tlpMain.Controls.Add(pnlArbol, 0, 0)

        _pnlDetalle = New Panel() With {.Dock = DockStyle.Fill, .BackColor = DosierColorTarjeta, .Padding = New Padding(14, 10, 14, 12), .Margin = New Padding(4, 0, 0, 0)}
        AddHandler _pnlDetalle.Paint, AddressOf PintarBordeTarjeta

        Dim lblDetLabel As New Label() With {.Dock = DockStyle.Top, .Height = 22, .Text = "DOCUMENTO SELECCIONADO", .Font = New Font("Segoe UI", 7.5!, FontStyle.Bold), .ForeColor = DosierColorTextoSuave}
        _lblDetalleTitulo = New Label() With {.Dock = DockStyle.Top, .Height = 28, .Padding = New Padding(0, 4, 0, 0), .Font = New Font("Segoe UI Semibold", 11.0!, FontStyle.Bold), .ForeColor = DosierColorTexto, .Text = "-"}
        _lblDetalleMeta = New Label() With {.Dock = DockStyle.Top, .Height = 36, .Font = New Font("Segoe UI", 8.5!), .ForeColor = DosierColorTextoSuave, .Text = ""}
        _lblDetalleEstado = New Label() With {.Dock = DockStyle.Top, .Height = 28, .Padding = New Padding(0, 6, 0, 0), .Font = New Font("Segoe UI Semibold", 9.0!, FontStyle.Bold), .ForeColor = DosierColorMuted, .Text = ""}

        Dim fpAcciones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        _btDetalleAccion = BotonPrimario("bt_dosier_detalle_accion", "GENERAR", AddressOf OnDosierAccionDetalle, True, 100)
        ' Capturar starts hidden and nothing in this method shows it.
        _btDetalleCapturar = BotonPrimario("bt_dosier_detalle_capturar", "Capturar", AddressOf OnDosierCapturarBlind, False, 90)
        _btDetalleCapturar.Visible = False
        _btDetallePagina = BotonPrimario("bt_dosier_detalle_pagina", "Pagina", AddressOf OnDosierPaginaSeccion, False, 80)
        fpAcciones.Controls.Add(_btDetalleAccion)
        fpAcciones.Controls.Add(_btDetalleCapturar)
        fpAcciones.Controls.Add(_btDetallePagina)

        ' Added in reverse of the visual order: because of docking, the last one added (the
        ' caption) ends up at the very top, followed by the title, the meta line and the state,
        ' with the action buttons pinned to the bottom.
        _pnlDetalle.Controls.Add(fpAcciones)
        _pnlDetalle.Controls.Add(_lblDetalleEstado)
        _pnlDetalle.Controls.Add(_lblDetalleMeta)
        _pnlDetalle.Controls.Add(_lblDetalleTitulo)
        _pnlDetalle.Controls.Add(lblDetLabel)
        tlpMain.Controls.Add(_pnlDetalle, 1, 0)

        tlp.Controls.Add(tlpMain, 0, 2)

        ' --- Pie: historial de emisiones como panel plegable.
        Dim pnlEmisionesWrap As New Panel() With {.Dock = DockStyle.Fill, .BackColor = DosierColorTarjeta, .Margin = New Padding(0, 6, 0, 0), .Padding = New Padding(1)}
        AddHandler pnlEmisionesWrap.Paint, AddressOf PintarBordeTarjeta
        ' This initial text has no count; ActualizarContadorEmisiones rewrites it with the number
        ' of rows once data is loaded.
        _btEmisionesToggle = New Button() With {.Dock = DockStyle.Top, .Height = 30, .FlatStyle = FlatStyle.Flat, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0), .Font = New Font("Segoe UI Semibold", 8.5!, FontStyle.Bold), .ForeColor = DosierColorTexto, .BackColor = Color.FromArgb(250, 251, 253), .Text = ">  Emisiones  |  historial de control de cambios", .Cursor = Cursors.Hand}
        _btEmisionesToggle.FlatAppearance.BorderSize = 0
        AddHandler _btEmisionesToggle.Click, AddressOf OnToggleEmisiones
        ' The body starts hidden, which matches the collapsed 34px footer row and the False flag
        ' set at the end of this method.
        _pnlEmisionesBody = New Panel() With {.Dock = DockStyle.Fill, .Visible = False}
        _dgvDosierEmisiones = NuevoGridDosier("dgv_dosier_emisiones")
        _dgvDosierEmisiones.Font = New Font("Segoe UI", 8)
        _pnlEmisionesBody.Controls.Add(_dgvDosierEmisiones)
        pnlEmisionesWrap.Controls.Add(_pnlEmisionesBody)
        pnlEmisionesWrap.Controls.Add(_btEmisionesToggle)
        tlp.Controls.Add(pnlEmisionesWrap, 0, 3)

        gb_dosier_config.Controls.Add(tlp)
        ' Resetting the flag makes a rebuilt tab always start collapsed, whatever state it had
        ' before.
        _emisionesExpandido = False
    End Sub


    ''' <summary>
    ''' Loads one circuit into the tab, either through the composite index path or through the
    ''' emissions-only path.
    ''' </summary>
    Public Sub CargarPanelDosierConfig(idCircuito As Integer)
        If _dgvDosierSecciones Is Nothing Then InicializarPestanaDosierConfig()
        ' The id is stored even when it is zero or negative, so the field always reflects the last
        ' request.
        _idCircuitoDosierCargado = idCircuito

        ' A non-positive id clears the titles, both grids and the detail panel, and then stops.
        If idCircuito <= 0 Then
            _lblDosierTitulo.Text = "Dosier de calidad"
            _lblDosierMeta.Text = "Seleccione un circuito."
            _dtDosierSecciones = Nothing
            _dgvDosierSecciones.DataSource = Nothing
            _dgvDosierEmisiones.DataSource = Nothing
            MostrarDetalleVacio()
            Exit Sub
        End If

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim referencia As String = CircuitoReferencia.LeerReferencia(funciones, idCircuito)
        ' rev is the highest ordinal among revisions that are not deleted, or "0" when there are
        ' none; for example, with ordinals 1, 2 and 3 where 3 is deleted, it is "2".
        Dim rev As String = funciones.Consulta_string("SELECT IFNULL(MAX(ordinal),0) AS rev FROM DodoM_circuitos_revisiones WHERE f_eliminar IS NULL AND id_circuito = " & idCircuito, "rev")

        Dim compuesto As New CircuitoDosierCompuesto(_asunto, _auth_id, _id_cliente)
        Dim idClienteLong As Integer
        ' If _id_cliente does not parse as an integer, TryParse leaves idClienteLong at 0, and the
        ' index is loaded with that value.
        Integer.TryParse(Convert.ToString(_id_cliente), idClienteLong)
        Dim docIndice As DocumentoDosierIndice = DocumentoDosierIndice.Cargar(funciones, "DOSSIER_CALIDAD", _asunto, idClienteLong)

        ' The title shows the reference and the revision, for example "X  |  rev 2".
        _lblDosierTitulo.Text = referencia & "  |  rev " & rev

        ' Camino legacy: sin indice compuesto o sin plantilla -> solo emisiones.
        If docIndice Is Nothing OrElse Not compuesto.TienePlantilla() Then
            _lblDosierMeta.Text = "Sin indice compuesto - camino Norravex clasico"
            _dtDosierSecciones = Nothing
            _dgvDosierSecciones.DataSource = Nothing
            _dgvDosierEmisiones.DataSource = compuesto.ListarEmisiones(idCircuito)
            EstilizarGridEmisiones()
            ActualizarContadorEmisiones()
            MostrarDetalleVacio()
            Exit Sub
        End If

        Dim overrideObra As Boolean = DocumentoDosierIndice.ExisteOverrideAsunto(funciones, "DOSSIER_CALIDAD", _asunto)
        ' The override suffix is added only when the matter has its own override of the
        ' DOSSIER_CALIDAD index.
        _lblDosierMeta.Text = "Plantilla " & docIndice.NivelTexto & If(overrideObra, "  |  override obra", "")

        Dim detalle As List(Of CircuitoDosierCompuesto.DetalleSeccion) = compuesto.EvaluarEstadoSecciones(idCircuito)
        Dim dt As New DataTable()
        ' "sel" is the first column so it becomes the checkbox column; the code columns after
        ' "obligatorio" are hidden later but kept for reading cell values.
        dt.Columns.Add("sel", GetType(Boolean))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("cod_seccion", GetType(String))
        dt.Columns.Add("titulo", GetType(String))
        dt.Columns.Add("origen", GetType(String))
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("a_demanda", GetType(String))
        dt.Columns.Add("obligatorio", GetType(String))
        dt.Columns.Add("id_tipo_fichero", GetType(Integer))
        dt.Columns.Add("cod_formato", GetType(String))
        dt.Columns.Add("cod_generador", GetType(String))
        dt.Columns.Add("cod_plantilla", GetType(String))

        For Each s As CircuitoDosierCompuesto.DetalleSeccion In detalle
            ' Sections with origin GENERAR or UPLOAD (any case) start checked, and COVER never
            ' does; for example, origin "upload" with code "cover" gives False.
            Dim softCheck As Boolean = (s.Origen.Equals("GENERAR", StringComparison.OrdinalIgnoreCase) OrElse s.Origen.Equals("UPLOAD", StringComparison.OrdinalIgnoreCase))
            If String.Equals(s.Cod, "COVER", StringComparison.OrdinalIgnoreCase) Then softCheck = False
            ' Standalone and Obligatorio become "si" or an empty string, a missing IdTipoFichero
            ' becomes 0, and cod_plantilla starts empty until the loop below fills it.
            dt.Rows.Add(softCheck, s.Orden, s.Cod, s.Titulo, s.Origen, s.Estado, If(s.Standalone, "si", ""), If(s.Obligatorio, "si", ""), s.IdTipoFichero.GetValueOrDefault(), s.CodFormato, s.CodGenerador, "")
        Next
        ' Every row whose code matches an index section (ignoring case) gets that section's
        ' template code, or an empty string when it has none; if codes repeat, each matching row
        ' is set.
        For Each sec In docIndice.Secciones
            For Each r As DataRow In dt.Rows
                If String.Equals(Convert.ToString(r("cod_seccion")), sec.Cod, StringComparison.OrdinalIgnoreCase) Then
                    r("cod_plantilla") = If(sec.CodPlantilla, "")
                End If
            Next
        Next

        ' Binding has to come before styling and coloring, because both routines work on the
        ' columns and rows that binding creates.
        _dtDosierSecciones = dt
        _dgvDosierSecciones.DataSource = dt
        EstilizarGridSecciones()
        AplicarColoresEstadoFilas()

        _dgvDosierEmisiones.DataSource = compuesto.ListarEmisiones(idCircuito)
        EstilizarGridEmisiones()
        ActualizarContadorEmisiones()

        ' The first row that is not COVER is preselected; if every row is COVER, filaInicial stays
        ' 0 and that row is selected.
        If _dgvDosierSecciones.Rows.Count > 0 Then
            _dgvDosierSecciones.ClearSelection()
            ' Preseleccionar la primera fila que no sea COVER.
            Dim filaInicial As Integer = 0
            For i As Integer = 0 To _dgvDosierSecciones.Rows.Count - 1
                If Not String.Equals(Convert.ToString(_dgvDosierSecciones.Rows(i).Cells("cod_seccion").Value), "COVER", StringComparison.OrdinalIgnoreCase) Then
                    filaInicial = i : Exit For
                End If
            Next
            _dgvDosierSecciones.Rows(filaInicial).Selected = True
            ActualizarPanelDetalle()
        Else
            MostrarDetalleVacio()
        End If
    End Sub

    ''' <summary>
    ''' Returns early before binding, when the grid has no columns yet.
    ''' </summary>
    Private Sub EstilizarGridSecciones()
        Dim g = _dgvDosierSecciones
        If g Is Nothing OrElse g.Columns.Count = 0 Then Exit Sub

        g.BackgroundColor = DosierColorTarjeta
        g.BorderStyle = BorderStyle.None
        g.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        g.GridColor = Color.FromArgb(232, 236, 242)
        g.RowTemplate.Height = 28
        g.ColumnHeadersHeight = 28
        ' Header visual styles are turned off so the custom header colors and font below actually
        ' take effect.
        g.EnableHeadersVisualStyles = False
        g.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {
            .BackColor = Color.FromArgb(250, 251, 253),
            .ForeColor = DosierColorTextoSuave,
            .Font = New Font("Segoe UI", 7.5!, FontStyle.Bold),
            .SelectionBackColor = Color.FromArgb(250, 251, 253),
            .Alignment = DataGridViewContentAlignment.MiddleLeft,
            .Padding = New Padding(4, 0, 0, 0)
        }
        g.DefaultCellStyle = New DataGridViewCellStyle() With {
            .BackColor = DosierColorTarjeta,
            .ForeColor = DosierColorTexto,
            .Font = New Font("Segoe UI", 8.5!),
            .SelectionBackColor = Color.FromArgb(226, 238, 244),
            .SelectionForeColor = DosierColorTexto,
            .Padding = New Padding(2, 0, 2, 0)
        }

        ' Solo la columna de checkbox es editable; el resto es solo lectura.
        g.ReadOnly = False
        For Each col As DataGridViewColumn In g.Columns
            col.ReadOnly = Not String.Equals(col.Name, "sel", StringComparison.OrdinalIgnoreCase)
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' The hidden columns still carry data that code reads through Cells(...).Value, such as
        ' cod_seccion in the preselection loop.
        For Each nombre In {"cod_seccion", "a_demanda", "obligatorio", "id_tipo_fichero", "cod_formato", "cod_generador", "cod_plantilla"}
            If g.Columns.Contains(nombre) Then g.Columns(nombre).Visible = False
        Next

        If g.Columns.Contains("sel") Then
            g.Columns("sel").HeaderText = ""
            g.Columns("sel").Width = 32
            g.Columns("sel").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
        If g.Columns.Contains("orden") Then
            g.Columns("orden").HeaderText = "#"
            g.Columns("orden").Width = 36
            g.Columns("orden").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            g.Columns("orden").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If
        If g.Columns.Contains("titulo") Then
            g.Columns("titulo").HeaderText = "Documento"
            g.Columns("titulo").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If
        If g.Columns.Contains("origen") Then
            g.Columns("origen").HeaderText = "Tipo"
            g.Columns("origen").Width = 72
            g.Columns("origen").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
        If g.Columns.Contains("estado") Then
            g.Columns("estado").HeaderText = "Estado"
            g.Columns("estado").Width = 110
            g.Columns("estado").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        End If
    End Sub

    ''' <summary>
    ''' Colors each state cell by matching lowercase substrings: for example "Listo" is ok, "Falta
    ''' fichero" and "sin plantilla" are warnings, "auto" is ok only as an exact match, and anything
    ''' else is muted.
    ''' </summary>
    Private Sub AplicarColoresEstadoFilas()
        If _dgvDosierSecciones Is Nothing Then Exit Sub
        For Each row As DataGridViewRow In _dgvDosierSecciones.Rows
            If row.IsNewRow Then Continue For
            Dim est = Convert.ToString(row.Cells("estado").Value).ToLowerInvariant()
            Dim c As Color = DosierColorMuted
            ' The ok test runs first, so a text that contains both "listo" and "falta" is shown as
            ' ok.
            If est.Contains("listo") OrElse est.Contains("generable") OrElse est.Contains("upload listo") OrElse est = "auto" Then
                c = DosierColorOk
            ElseIf est.Contains("falta") OrElse est.Contains("sin ") Then
                c = DosierColorWarn
            End If
            row.Cells("estado").Style.ForeColor = c
            ' Setting the selection color to the same value keeps the state color visible on the
            ' selected row.
            row.Cells("estado").Style.SelectionForeColor = c
        Next
    End Sub

    ''' <summary>
    ''' Unlike the section grid, this whole grid is read-only, and each header is renamed or hidden
    ''' only if the bound table has that column.
    ''' </summary>
    Private Sub EstilizarGridEmisiones()
        Dim g = _dgvDosierEmisiones
        If g Is Nothing OrElse g.Columns.Count = 0 Then Exit Sub
        g.BackgroundColor = DosierColorTarjeta
        g.BorderStyle = BorderStyle.None
        g.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        g.GridColor = Color.FromArgb(232, 236, 242)
        g.RowTemplate.Height = 24
        g.ColumnHeadersHeight = 24
        g.EnableHeadersVisualStyles = False
        g.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {
            .BackColor = Color.FromArgb(250, 251, 253),
            .ForeColor = DosierColorTextoSuave,
            .Font = New Font("Segoe UI", 7.5!, FontStyle.Bold)
        }
        g.DefaultCellStyle = New DataGridViewCellStyle() With {
            .Font = New Font("Segoe UI", 8),
            .ForeColor = DosierColorTexto,
            .SelectionBackColor = Color.FromArgb(226, 238, 244)
        }
        PorcentajeEndGridEstilo.OcultarColumnasId(g)
        g.ReadOnly = True
        If g.Columns.Contains("tipo") Then g.Columns("tipo").HeaderText = "Tipo"
        If g.Columns.Contains("cod_emision") Then g.Columns("cod_emision").HeaderText = "Emision"
        If g.Columns.Contains("rev_circuito") Then g.Columns("rev_circuito").HeaderText = "Rev"
        If g.Columns.Contains("rev_isometricos_resumen") Then g.Columns("rev_isometricos_resumen").Visible = False
        If g.Columns.Contains("f_emision") Then g.Columns("f_emision").HeaderText = "Fecha"
        If g.Columns.Contains("n_secciones") Then g.Columns("n_secciones").HeaderText = "Docs"
        If g.Columns.Contains("f_firma") Then g.Columns("f_firma").Visible = False
        If g.Columns.Contains("ruta_pdf") Then g.Columns("ruta_pdf").Visible = False
        If g.Columns.Contains("id_firma_revision") Then g.Columns("id_firma_revision").Visible = False
    End Sub

    ''' <summary>
    ''' The count is taken only when the data source is a DataTable and is 0 otherwise; for example,
    ''' 1 row gives "1 registro" and 3 rows give "3 registros".
    ''' </summary>
    Private Sub ActualizarContadorEmisiones()
        Dim n As Integer = 0
        If _dgvDosierEmisiones IsNot Nothing AndAlso _dgvDosierEmisiones.DataSource IsNot Nothing Then
            Dim dt = TryCast(_dgvDosierEmisiones.DataSource, DataTable)
            If dt IsNot Nothing Then n = dt.Rows.Count
        End If
        ' "v" marks the expanded state and ">" the collapsed state, following _emisionesExpandido.
        Dim flecha As String = If(_emisionesExpandido, "v", ">")
        If _btEmisionesToggle IsNot Nothing Then
            _btEmisionesToggle.Text = flecha & "  Emisiones  |  " & CStr(n) & If(n = 1, " registro", " registros") & " de control de cambios"
        End If
    End Sub

    ''' <summary>
    ''' Flips the footer between collapsed and expanded, then refreshes the label so the arrow
    ''' matches.
    ''' </summary>
    Private Sub OnToggleEmisiones(sender As Object, e As EventArgs)
        _emisionesExpandido = Not _emisionesExpandido
        _pnlEmisionesBody.Visible = _emisionesExpandido

        ' This assumes the layout panel built by InicializarPestanaDosierConfig is the first
        ' control of the group box; if it is not, TryCast yields Nothing and the row is not
        ' resized.
        Dim tlp = TryCast(gb_dosier_config.Controls(0), TableLayoutPanel)
        If tlp IsNot Nothing AndAlso tlp.RowStyles.Count >= 4 Then
            ' Row 3 is the footer: it is 140px when expanded so the grid has room, and 34px when
            ' collapsed, which is about the height of the 30px toggle button.
            tlp.RowStyles(3).Height = If(_emisionesExpandido, 140, 34)
            tlp.RowStyles(3).SizeType = SizeType.Absolute
        End If

        ActualizarContadorEmisiones()
    End Sub

    Private Sub OnDosierSeleccionCambiada(sender As Object, e As EventArgs)
        ActualizarPanelDetalle()
    End Sub

    Private Sub OnDosierCeldaClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Clicks on the header row (index -1) or on the row header column (index -1) are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        If String.Equals(_dgvDosierSecciones.Columns(e.ColumnIndex).Name, "sel", StringComparison.OrdinalIgnoreCase) Then
            ' A DataGridView checkbox otherwise keeps its new value pending until the cell loses
            ' focus; committing here writes it to the bound "sel" column at once.
            _dgvDosierSecciones.CommitEdit(DataGridViewDataErrorContexts.Commit)
            _dgvDosierSecciones.EndEdit()
        End If
    End Sub

End Class
