' Builds an Excel welding book for one asunto. Generar runs one large query (SqlCompleto, with the
' per-test pivot from SqlBloquesEndPivot) and looks up the asunto code and client name.
' EscribirXlsx then copies an embedded xlsx template to the output path and edits it in place as a
' zip archive. AsegurarEstiloBordes first adds a thin-border cell style to styles.xml and returns
' its index, which every data cell uses. The sheet XML is patched as text, split at </sheetData>
' and streamed back with one row per query row, with EscXml making text valid element content.
' Failures come back as Generar's returned message rather than as exceptions.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Exportación CONTROL.WB: UNA consulta masiva (sin bucle por unión), plantilla xlsx con bordes,
''' escritura optimizada escribiendo el XML de la hoja (OOXML inline strings, sin librerías externas).
''' </summary>
Public Class WeldingBookRapido

    ''' <summary>
    ''' Rows above this one come from the template and are kept; N query rows fill rows 6 to 6+N-1.
    ''' </summary>
    Private Const PrimeraFilaDatos As Integer = 6
    ''' <summary>
    ''' This is both the number of cells written per row and the minimum column count required from
    ''' the query. The SELECT in SqlCompleto yields exactly 93 columns, and the writer maps them by
    ''' position, so adding or reordering a SELECT column shifts every later spreadsheet column.
    ''' </summary>
    Private Const NumColumnas As Integer = 93 ' A..CU
    ''' <summary>
    ''' Genera el Welding Book con un único acceso a BD.
    ''' Devuelve "" si todo bien, o un texto con el error.
    ''' </summary>
    Public Shared Function Generar(idAsunto As Integer, funciones As Funciones, rutaSalida As String,
                                    ByRef nFilas As Integer, Optional progreso As Action(Of String) = Nothing) As String
        Try
            If progreso IsNot Nothing Then progreso("Welding Book: consultando datos (consulta única)…")
            ' The whole result set is held in memory before any writing starts.
            Dim dt As DataTable = funciones.Consulta_datatable(SqlCompleto(idAsunto))
            ' When there are no rows, the method returns before the output file is created or
            ' overwritten.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Return "No hay uniones para el welding book."
            End If
            ' Only too few columns is rejected; columns beyond the 93rd are ignored by the writer
            ' loop.
            If dt.Columns.Count < NumColumnas Then
                Return "La consulta devolvió " & dt.Columns.Count & " columnas (esperadas " & NumColumnas & ")."
            End If
            ' nFilas is assigned only after both checks pass, and it stays set even if writing
            ' fails later.
            nFilas = dt.Rows.Count
            Dim codAsunto As String = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture), "asunto")
            ' If the code is blank, the numeric id as text is used instead, so column A is never
            ' empty.
            If String.IsNullOrWhiteSpace(codAsunto) Then codAsunto = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
            ' An empty client name is allowed; EscribirXlsx then leaves cell X2 of the template
            ' untouched.
            Dim nombreCliente As String = funciones.Consulta_string("SELECT c.cliente FROM clientes as c LEFT JOIN DodoM_contrato_cliente as d on d.id_cliente=c.id_cliente and f_eliminar IS NULL WHERE d.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & ";" _
              , "cliente")
            If progreso IsNot Nothing Then progreso("Welding Book: escribiendo Excel (" & nFilas.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " uniones)…")
            ' An empty return value is the success signal for callers.
            EscribirXlsx(dt, codAsunto, nombreCliente, rutaSalida)
            Return ""
        Catch ex As Exception
            ' Any exception, including missing template parts thrown by EscribirXlsx, becomes the
            ' returned text, and the output file may be left partly written.
            Return ex.Message
        End Try
    End Function

    ' -----------------------------------------------------------------------------------
    ' Consulta masiva
    ' -----------------------------------------------------------------------------------
    Public Shared Function SqlCompleto(idAsunto As Integer) As String
        ' Invariant culture keeps the id as plain digits, because it is spliced into several joins
        ' and the pivot subquery.
        Dim a As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' SELECT order is spreadsheet column order. ASUNTO is an empty placeholder because the
        ' writer puts codAsunto in column 0. HOJA takes the last '-' segment if it starts with H,
        ' else the part after the last '_': "ABC-H02" gives "H02", "ABC_3" gives "3", "ABC" gives
        ' "". The en subquery already has one row per union, and the outer GROUP BY u.id_union
        ' keeps one row per union. Rows are sorted by isometric, then union code.
        Return "SELECT
    '' AS ASUNTO,
    g.autorizacion_cambio AS ORDEN_TRABAJO,
    runi.cod_unidad AS UNIDAD,
    c.cod_circuito AS CIRCUITO,
    cat.categoria AS CATEGORIA,
    p.presion_prueba AS PRESION_PRUEBA,
    i.cod_isometrico AS ISOMETRICO,
    l.linea AS LINEA,
    ll.pid AS PID,
    ll.diam_inch AS DIAMETRO_PRINCIPAL,
    flu.cod_circ_fluido AS SERVICIO,
    nl.cod_n_linea AS N_LINEA,
    CASE
      WHEN LEFT(SUBSTRING_INDEX(i.cod_isometrico, '-', -1), 1) = 'H' THEN SUBSTRING_INDEX(i.cod_isometrico, '-', -1)
      WHEN i.cod_isometrico LIKE '%\_%' THEN SUBSTRING_INDEX(i.cod_isometrico, '_', -1)
      ELSE ''
    END AS HOJA,
    rv.revision AS REVISION,
    esp.cod_especificacion AS ESPECIFICACION,
    m.material AS TIPO_MATERIAL1,
    '' AS TIPO_MATERIAL2,
    trm.cod_tramo AS TRAMO,
    u.cod_union AS UNION_,
    tu.tipo_union AS TIPO,
    d.diametro_pulgadas AS DIAMETRO,
    IFNULL(s.`schedule`, rat.rating) AS `SCHEDULE`,
    ub.cod_ubicacion AS UBICACION,
    g.tie_in AS TIE_IN,
    IFNULL(wp.procedimiento, cw.procedimiento) AS WPS,
    REPLACE(IFNULL(pu.fecha_armado, pu.fecha_embridado), '/', '-') AS F_FABRICACION,
    pu.tubero1 AS TUBERO,
    REPLACE(pu.fecha_soldado, '/', '-') AS F_SOLDADO,
    es1.cod_soldador AS SOLDADOR1,
    es2.cod_soldador AS SOLDADOR2,
    tp1.tipo_pieza AS DESCR_MATERIAL1,
    col1.cod_colada AS COLADA1,
    tp2.tipo_pieza AS DESCR_MATERIAL2,
    col2.cod_colada AS COLADA2,
    IF(ISNULL(cw.metal_aportacion_electrodo), b1.material_base,
       CONCAT_WS('/', b1.material_base, b2.material_base)) AS DESCR_MATERIALAPORTE,
    IF(ISNULL(cw.metal_aportacion_electrodo), mc1.colada,
       CONCAT_WS('/', mc1.colada, mc2.colada)) AS COLADAAPORTE,
    en.fecha1, en.informe1,
    en.req2, en.fecha2, en.informe2,
    en.placas3,
    IF(en.req3 IS NULL, NULL, en.placas_a3) AS placas_a3,
    en.req3, en.fecha3, en.informe3,
    IF(en.req3 IS NULL, NULL, en.placas_a3) AS placas_aa3,
    NULLIF(en.placas_r3, 0) AS placas_r3,
    NULLIF(en.placas_rf3, 0) AS placas_rf3,
    en.sectores3,
    en.req17, en.fecha17, en.informe17,
    en.req4, en.fecha4, en.informe4,
    IF(en.req4 IS NULL, NULL, en.placas_a4) AS placas_a4,
    NULLIF(en.placas_r4, 0) AS placas_r4,
    NULLIF(en.placas_rf4, 0) AS placas_rf4,
    en.sectores4,
    en.req6, en.fecha6, en.informe6,
    en.req11, en.fecha11, en.informe11,
    en.req15, en.fecha15, en.informe15,
    en.req16, en.fecha16, en.informe16,
    en.req5, en.fecha5, en.informe5,
    en.req8, en.fecha8, en.informe8,
    en.req7, en.fecha7, en.informe7,
    en.req9, en.fecha9, en.informe9,
    en.req10, en.fecha10, en.informe10,
    en.req13, en.fecha13, en.informe13,
    en.req12, en.fecha12, en.informe12
FROM gstpr_wm_uniones u
JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & a & "
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro
LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = g.schedule
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN gstpr_iso_material m ON m.id_material = g.material
LEFT JOIN gstpr_iso_rating rat ON rat.id_rating = g.rating
LEFT JOIN gstpr_wm_tramos trm ON trm.id_tramo = u.id_tramo
LEFT JOIN gstpr_wm_circuitos c ON c.id_circuito = u.id_circuito AND c.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_datos_pruebas p ON p.id_circuito = c.id_circuito AND p.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_categoria cat ON cat.id_circ_categoria = p.id_circ_categoria
LEFT JOIN DodoM_norravex_contrato_unidad dcu ON dcu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad runi ON runi.id_unidad = dcu.id_unidad AND runi.f_eliminar IS NULL
LEFT JOIN (SELECT id_isometrico, MAX(revision) AS revision
           FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) rv
  ON rv.id_isometrico = i.id_isometrico
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
  ON gi.id_isometrico = u.id_isometrico AND gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL AND l.id_asunto = " & a & "
LEFT JOIN DodoM_lineaswm_numero_linea nl ON nl.id_n_linea = l.id_n_linea AND nl.f_eliminar IS NULL
LEFT JOIN DodoM_linelist_proceso ll ON ll.id_linea = l.id_linea AND ll.id_asunto = " & a & "
LEFT JOIN (SELECT lc.id_n_linea, f.cod_circ_fluido
           FROM gstpr_iso_linea_copy1 lc
           LEFT JOIN DodoM_lineaswm_fluidos f ON f.id_circ_fluido = lc.id_circ_fluido
           WHERE lc.f_eliminar IS NULL) flu
  ON flu.id_n_linea = l.id_n_linea
LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion
LEFT JOIN DodoM_combinaciones_wps_hash w
  ON w.id_especificacion = g.cod_especificacion AND w.id_tipo_union = g.tipo_union
 AND w.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union pu ON pu.id_union = u.id_union AND pu.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps wp ON wp.id_wps = pu.wps
LEFT JOIN gstpr_calidad_wps cw ON cw.id_wps = COALESCE(wp.id_wps, w.id_wps)
LEFT JOIN gstpr_calidad_material_base b1 ON b1.id_material_base = cw.metal_aportacion_varilla
LEFT JOIN gstpr_calidad_material_base b2 ON b2.id_material_base = cw.metal_aportacion_electrodo
LEFT JOIN gstpr_calidad_material_base_coladas_tipo_asunto mc1
  ON mc1.id_material_base = cw.metal_aportacion_varilla AND mc1.id_asunto = " & a & "
LEFT JOIN gstpr_calidad_material_base_coladas_tipo_asunto mc2
  ON mc2.id_material_base = cw.metal_aportacion_electrodo AND mc2.id_asunto = " & a & "
LEFT JOIN empleados es1 ON es1.cod_empleado = pu.soldador1
LEFT JOIN empleados es2 ON es2.cod_empleado = pu.soldador2
LEFT JOIN gstpr_wm_datos_caracteristicas_union_configuracion cfg
  ON cfg.id_union = u.id_union AND cfg.f_eliminar IS NULL
LEFT JOIN gstpr_prod_list_tipos_piezas tp1 ON tp1.id_tipo_pieza = cfg.id_elemento1
LEFT JOIN gstpr_prod_list_tipos_piezas tp2 ON tp2.id_tipo_pieza = cfg.id_elemento2
LEFT JOIN gstpr_wm_colada col1 ON col1.id_colada = cfg.id_colada1
LEFT JOIN gstpr_wm_colada col2 ON col2.id_colada = cfg.id_colada2
LEFT JOIN (
    SELECT
        r.id_union," & SqlBloquesEndPivot() & "
    FROM gstpr_wm_end_requeridos r
    JOIN gstpr_wm_uniones u2 ON u2.id_union = r.id_union AND u2.f_eliminar IS NULL
    JOIN gstpr_wm_isometricos i2
      ON i2.id_isometrico = u2.id_isometrico AND i2.f_eliminar IS NULL AND i2.id_asunto = " & a & "
    LEFT JOIN gstpr_wm_end_requeridos_r_i ri
      ON ri.id_end_requerido = r.id_end_requerido AND ri.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_end_sectores sec
      ON sec.id_end_requerido = r.id_end_requerido AND sec.f_eliminar IS NULL
     AND sec.id_end_requerido_r_i = ri.id_end_requerido_r_i
    LEFT JOIN gstpr_wm_sectores_rx sx ON sx.id_sector_rx = sec.id_sector_rx
    LEFT JOIN gstpr_wm_end_informes inf
      ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_datos_caracteristicas_end_informe c
      ON c.id_end_informe = inf.id_end_informe AND c.id_caracteristica = 91 AND c.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_end_remesas rem
      ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g2
      ON g2.id_union = r.id_union AND g2.f_eliminar IS NULL
    LEFT JOIN gstpr_iso_diametros d2 ON d2.id_diametro = g2.diametro
    WHERE r.f_eliminar IS NULL
    GROUP BY r.id_union
) en ON en.id_union = u.id_union
WHERE u.f_eliminar IS NULL AND u.is_welding_book = '1' AND i.is_welding_book = '1'
GROUP BY u.id_union
ORDER BY i.cod_isometrico, u.cod_union"
    End Function

    ''' <summary>
    ''' Builds the aggregate list of the en subquery, which groups by r.id_union, so each union's
    ''' required tests collapse into one row of per-test columns.
    ''' </summary>
    Private Shared Function SqlBloquesEndPivot() As String
        Dim sb As New StringBuilder()
        ' The outer SELECT picks these columns by alias, so this order does not set spreadsheet
        ' order. Ids 3, 14 and 4 are handled separately below.
        Dim ends() As Integer = {1, 2, 17, 6, 11, 15, 16, 5, 8, 7, 9, 10, 13, 12}
        For Each idEnd As Integer In ends
            Dim ie As String = idEnd.ToString(Globalization.CultureInfo.InvariantCulture)
            sb.AppendLine()
            ' MAX over 'X' and NULLs gives 'X' if the union has any required record of this test,
            ' and NULL if it has none.
            sb.AppendLine("        MAX(IF(r.id_end = " & ie & ", 'X', NULL)) AS req" & ie & ",")
            ' The date is the value of characteristic 91 on the linked report, from join c.
            sb.AppendLine("        MAX(IF(r.id_end = " & ie & ", c.valor, NULL)) AS fecha" & ie & ",")
            ' The report code is used, or the remittance code when there is no report. Append
            ' leaves the trailing comma on this line, and the next AppendLine starts the following
            ' line.
            sb.Append("        MAX(IF(r.id_end = " & ie & ", IFNULL(inf.cod_end_informe, rem.cod_end_remesa), NULL)) AS informe" & ie & ",")
        Next
        sb.AppendLine()
        ' Ids 3 and 14 are merged into one group with suffix 3. placas3 is the planned plate
        ' count: 1 for union type 7, otherwise the diameter's plates.
        sb.AppendLine("        MAX(IF(r.id_end IN (3, 14), IF(g2.tipo_union = 7, 1, d2.placas), NULL)) AS placas3,")
        ' Accepted plates are capped at the planned count. With 4 planned and 5 distinct sectors
        ' with result 1, LEAST(5, 4) = 4. With no planned count, IFNULL makes the cap 0.
        sb.AppendLine("        LEAST(COUNT(DISTINCT IF(r.id_end IN (3, 14) AND sec.resultado = 1, sec.id_end_sector, NULL)),")
        sb.AppendLine("              IFNULL(MAX(IF(r.id_end IN (3, 14), IF(g2.tipo_union = 7, 1, d2.placas), NULL)), 0)) AS placas_a3,")
        sb.AppendLine("        MAX(IF(r.id_end IN (3, 14), 'X', NULL)) AS req3,")
        sb.AppendLine("        MAX(IF(r.id_end IN (3, 14), c.valor, NULL)) AS fecha3,")
        sb.AppendLine("        MAX(IF(r.id_end IN (3, 14), IFNULL(inf.cod_end_informe, rem.cod_end_remesa), NULL)) AS informe3,")
        ' This counts joined rows, not distinct sectors, where result is 0 and a report is
        ' attached. The outer NULLIF shows 0 as a blank cell.
        sb.AppendLine("        SUM(IF(r.id_end IN (3, 14) AND sec.resultado = 0 AND ri.id_end_informe IS NOT NULL, 1, 0)) AS placas_r3,")
        ' Distinct sectors with result 2; the outer query also blanks a 0 here.
        sb.AppendLine("        COUNT(DISTINCT IF(r.id_end IN (3, 14) AND sec.resultado = 2, sec.id_end_sector, NULL)) AS placas_rf3,")
        ' Distinct sector codes (comma-separated by default) for sectors not accepted that belong
        ' to a report; NULL when there are none.
        sb.AppendLine("        GROUP_CONCAT(DISTINCT IF(r.id_end IN (3, 14) AND sec.resultado <> 1 AND ri.id_end_informe IS NOT NULL, sx.cod_sector_rx, NULL)) AS sectores3,")
        sb.AppendLine("        MAX(IF(r.id_end = 4, 'X', NULL)) AS req4,")
        sb.AppendLine("        MAX(IF(r.id_end = 4, c.valor, NULL)) AS fecha4,")
        sb.AppendLine("        MAX(IF(r.id_end = 4, IFNULL(inf.cod_end_informe, rem.cod_end_remesa), NULL)) AS informe4,")
        ' Test 4 gets the same accepted, rejected and sector aggregates as group 3, but no
        ' separate planned-plates column.
        sb.AppendLine("        LEAST(COUNT(DISTINCT IF(r.id_end = 4 AND sec.resultado = 1, sec.id_end_sector, NULL)),")
        sb.AppendLine("              IFNULL(MAX(IF(r.id_end = 4, IF(g2.tipo_union = 7, 1, d2.placas), NULL)), 0)) AS placas_a4,")
        sb.AppendLine("        SUM(IF(r.id_end = 4 AND sec.resultado = 0 AND ri.id_end_informe IS NOT NULL, 1, 0)) AS placas_r4,")
        sb.AppendLine("        COUNT(DISTINCT IF(r.id_end = 4 AND sec.resultado = 2, sec.id_end_sector, NULL)) AS placas_rf4,")
        ' The last item has no trailing comma because the subquery's FROM follows directly.
        sb.Append("        GROUP_CONCAT(DISTINCT IF(r.id_end = 4 AND sec.resultado <> 1 AND ri.id_end_informe IS NOT NULL, sx.cod_sector_rx, NULL)) AS sectores4")
        Return sb.ToString()
    End Function

    ' -----------------------------------------------------------------------------------
    ' XLSX progresivo
    ' -----------------------------------------------------------------------------------
    Private Shared Sub EscribirXlsx(dt As DataTable, codAsunto As String, nombreCliente As String, rutaSalida As String)
        ' 1) Copia limpia de la plantilla (desde recursos)
        File.WriteAllBytes(rutaSalida, My.Resources.weldingbook_limpio)

        ' WriteAllBytes above has replaced any existing file with the template. Update mode allows
        ' reading, deleting and recreating entries, and the archive is saved when this Using block
        ' disposes it.
        Using zip As ZipArchive = ZipFile.Open(rutaSalida, ZipArchiveMode.Update)
            ' 2) Añadir estilo con bordes
            Dim idxEstilo As Integer = AsegurarEstiloBordes(zip)
            ' 3) Sustituir dimension y sheetPr en la hoja, preparar header + apertura sheetData
            Dim sheet As ZipArchiveEntry = zip.GetEntry("xl/worksheets/sheet1.xml")
            If sheet Is Nothing Then Throw New InvalidOperationException("La plantilla no contiene xl/worksheets/sheet1.xml.")
            Dim xml As String
            ' The whole sheet is read into a string. The edits below match literal text, so they
            ' silently do nothing if the template's attribute order or spacing differs.
            Using sr As New StreamReader(sheet.Open(), Encoding.UTF8)
                xml = sr.ReadToEnd()
            End Using
            ' With 3 rows, ultimaFila = 6 + 3 - 1 = 8 and the dimension becomes A1:CU8. Zero rows
            ' never reach here because Generar returns earlier.
            Dim ultimaFila As Integer = PrimeraFilaDatos + dt.Rows.Count - 1
            ' Multipágina: pageSetup fitToWidth=1
            xml = xml.Replace("<pageSetup paperSize=""9"" orientation=""landscape""", "<pageSetup paperSize=""8"" fitToWidth=""1"" fitToHeight=""0"" orientation=""landscape""")
            ' fitToWidth only takes effect with fitToPage in sheetPr, which must come before
            ' dimension in the worksheet. The check looks only for the literal "<sheetPr>".
            If Not xml.Contains("<sheetPr>") Then
                xml = xml.Replace("<dimension ", "<sheetPr><pageSetUpPr fitToPage=""1""/></sheetPr><dimension ")
            End If
            xml = Regex.Replace(xml, "<dimension ref=""[^""]*""/>", "<dimension ref=""A1:CU" & ultimaFila.ToString(Globalization.CultureInfo.InvariantCulture) & """/>")
            If Not String.IsNullOrWhiteSpace(nombreCliente) Then
                ' Sustituir la celda X2 (plantilla) o insertarla en el lugar correcto
                Dim reX2 As String = " t=""inlineStr""><is><t>" & EscXml(nombreCliente) & "</t></is></c>"
                ' This matches only an empty, self-closing X2 cell; group 1 keeps its optional
                ' style.
                Dim m As Match = Regex.Match(xml, "<c r=""X2""( s=""\d+"")?\s*/>")
                If m.Success Then
                    ' The X2 cell is rewritten as an inline-string cell with the same style. An X2
                    ' that already has content matches neither branch and is left as is.
                    xml = xml.Replace(m.Value, "<c r=""X2""" & m.Groups(1).Value & reX2)
                ElseIf Not xml.Contains("<c r=""X2""") Then
                    ' Cells in a row must be in column order, so a missing X2 goes right before
                    ' AB2. Without AB2, nothing is inserted.
                    Dim p2 As Integer = xml.IndexOf("<c r=""AB2""", StringComparison.Ordinal)
                    If p2 >= 0 Then xml = xml.Insert(p2, "<c r=""X2""" & reX2)
                End If
            End If
            Dim posSd As Integer = xml.IndexOf("</sheetData>", StringComparison.Ordinal)
            If posSd < 0 Then Throw New InvalidOperationException("Plantilla WB sin sheetData.")
            ' cabecera stops just before </sheetData>, so the template rows stay and data rows
            ' follow them. Row numbers starting at 6 must therefore exceed any template row.
            Dim cabecera As String = xml.Substring(0, posSd)
            Dim cola As String = xml.Substring(posSd)

            ' The entry is recreated for streaming; Fastest compression favours speed on what can
            ' be a large sheet.
            sheet.Delete()
            Dim sheetNew As ZipArchiveEntry = zip.CreateEntry("xl/worksheets/sheet1.xml", CompressionLevel.Fastest)
            ' Output is UTF-8 without BOM, written row by row, so the full sheet never exists as
            ' one string.
            Using w As New StreamWriter(sheetNew.Open(), New UTF8Encoding(False), 65536)
                ' Cabecera + inicio del sheetData; se cierra en la cola.
                w.Write(cabecera)
                ' Estilo para celdas de datos: con bordes
                Dim styAttr As String = " s=""" & idxEstilo.ToString(Globalization.CultureInfo.InvariantCulture) & """"
                ' One builder is reused for all rows and cleared at the start of each.
                Dim sb As New StringBuilder(16384)
                For r As Integer = 0 To dt.Rows.Count - 1
                    sb.Clear()
                    ' Cells carry no r attribute, so Excel places them consecutively from column
                    ' A.
                    sb.Append("<row r=""").Append((PrimeraFilaDatos + r).ToString(Globalization.CultureInfo.InvariantCulture)).Append(""">")
                    Dim row As DataRow = dt.Rows(r)
                    ' Each row gets exactly 93 cells, empty ones included, so the bordered style
                    ' covers the full width.
                    For c As Integer = 0 To NumColumnas - 1
                        If c = 0 Then
                            ' Column 0 always holds the asunto code, whatever the query returned
                            ' there.
                            sb.Append("<c").Append(styAttr).Append(" t=""inlineStr""><is><t>").Append(EscXml(codAsunto)).Append("</t></is></c>")
                        Else
                            Dim v As Object = row(c)
                            ' A null value still writes a styled empty cell, so its border is
                            ' drawn.
                            If v Is Nothing OrElse v Is DBNull.Value Then
                                sb.Append("<c").Append(styAttr).Append("/>")
                            ElseIf TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is SByte OrElse TypeOf v Is UInt16 OrElse TypeOf v Is UInt32 OrElse TypeOf v Is UInt64 Then
                                ' Numéricos nativos: tipo <v> sin t (default numérico)
                                sb.Append("<c").Append(styAttr).Append("><v>").Append(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)).Append("</v></c>")
                            Else
                                ' Other types, such as strings and dates, become text in the
                                ' current culture, so dates appear in the machine's local format
                                ' rather than as Excel date values.
                                Dim s As String = Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
                                If String.IsNullOrEmpty(s) Then
                                    sb.Append("<c").Append(styAttr).Append("/>")
                                Else
                                    ' s is non-empty here, so its first and last characters exist.
                                    Dim espacio As Boolean = Char.IsWhiteSpace(s(0)) OrElse Char.IsWhiteSpace(s(s.Length - 1))
                                    sb.Append("<c").Append(styAttr).Append(" t=""inlineStr""><is><t")
                                    ' xml:space="preserve" keeps leading and trailing spaces that
                                    ' XML readers would otherwise drop.
                                    If espacio Then sb.Append(" xml:space=""preserve""")
                                    sb.Append(">").Append(EscXml(s)).Append("</t></is></c>")
                                End If
                            End If
                        End If
                    Next
                    sb.Append("</row>")
                    ' Each finished row goes to the stream before the next one is built.
                    w.Write(sb.ToString())
                Next
                ' cola starts with </sheetData> and carries the rest of the template sheet
                ' unchanged.
                w.Write(cola)
            End Using
        End Using        ' Cerrar Zip
    End Sub

    ' -----------------------------------------------------------------------------------
    ' Estilo con bordes finos: añade border + cellXfs
    ' -----------------------------------------------------------------------------------
    Private Shared Function AsegurarEstiloBordes(zip As ZipArchive) As Integer
        ' Appends one thin-border definition and one cell format that uses it. Both go at the end
        ' of their lists, so their zero-based indices equal the old counts.
        Dim sum As ZipArchiveEntry = zip.GetEntry("xl/styles.xml")
        If sum Is Nothing Then Throw New InvalidOperationException("La plantilla no contiene xl/styles.xml.")
        Dim xml As String
        Using sr As New StreamReader(sum.Open(), Encoding.UTF8)
            xml = sr.ReadToEnd()
        End Using
        ' The regex needs the exact form <borders count="N">, or an exception is thrown.
        Dim mB As Match = Regex.Match(xml, "<borders count=""(\d+)"">")
        If Not mB.Success Then Throw New InvalidOperationException("styles.xml sin <borders>.")
        Dim nB As Integer = Integer.Parse(mB.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        ' If count is 3, it becomes 4 and the new border's index is 3.
        xml = xml.Replace(mB.Value, "<borders count=""" & (nB + 1).ToString(Globalization.CultureInfo.InvariantCulture) & """>")
        ' The new border is inserted before the closing tag, which appears once in styles.xml.
        xml = xml.Replace("</borders>", "<border><left style=""thin""><color auto=""1""/></left><right style=""thin""><color auto=""1""/></right><top style=""thin""><color auto=""1""/></top><bottom style=""thin""><color auto=""1""/></bottom><diagonal/></border></borders>")

        ' The same count-then-append pattern is used for cell formats.
        Dim mX As Match = Regex.Match(xml, "<cellXfs count=""(\d+)"">")
        If Not mX.Success Then Throw New InvalidOperationException("styles.xml sin <cellXfs>.")
        Dim nX As Integer = Integer.Parse(mX.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
        xml = xml.Replace(mX.Value, "<cellXfs count=""" & (nX + 1).ToString(Globalization.CultureInfo.InvariantCulture) & """>")
        ' borderId points at the border just added; number format, font and fill use index 0. With
        ' 10 existing xfs, this one is index 10 and cells get s="10".
        Dim xf As String = "<xf numFmtId=""0"" fontId=""0"" fillId=""0"" borderId=""" & nB.ToString(Globalization.CultureInfo.InvariantCulture) & """ xfId=""0"" applyBorder=""1""/>"
        xml = xml.Replace("</cellXfs>", xf & "</cellXfs>")

        ' The styles entry is replaced the same way as the sheet entry, but with Optimal
        ' compression because it is small.
        sum.Delete()
        Dim nuevo As ZipArchiveEntry = zip.CreateEntry("xl/styles.xml", CompressionLevel.Optimal)
        Using w As New StreamWriter(nuevo.Open(), New UTF8Encoding(False))
            w.Write(xml)
        End Using
        ' The old cellXfs count is the index of the format just appended.
        Return nX
    End Function

    ' -----------------------------------------------------------------------------------
    ' Escape XML
    ' -----------------------------------------------------------------------------------
    Private Shared Function EscXml(s As String) As String
        ' Null and empty input both return an empty string.
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New StringBuilder(s.Length + 8)
        For Each ch As Char In s
            ' Only &, < and > are escaped, which is enough because every caller puts the result in
            ' element text, never in an attribute.
            Select Case ch
                Case "&"c : sb.Append("&amp;")
                Case "<"c : sb.Append("&lt;")
                Case ">"c : sb.Append("&gt;")
                Case Else
                    ' Characters below space other than tab, LF and CR are dropped, because XML
                    ' 1.0 does not allow them in a document.
                    If ch >= " "c OrElse ch = vbTab OrElse ch = vbLf OrElse ch = vbCr Then
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
