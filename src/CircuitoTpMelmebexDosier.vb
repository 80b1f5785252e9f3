Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Rellena el dosier TP del SPEC TP-MELMEBEX (TP0001) sobre el libro plantilla e
''' intenta generar el PDF del dosier mediante Excel (COM).
''' </summary>
Public Class CircuitoTpMelmebexDosier

    Public _asunto As Integer
    Public _auth_id As Integer
    Public _id_cliente As Integer

    ''' <summary> Carpeta donde se guardan los dosieres generados. </summary>
    Private Const RutaDosieres As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"

    Public Sub New(ByVal asunto As Integer, ByVal auth_id As Integer, ByVal id_cliente As Integer)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub

    ''' <summary>
    ''' Genera el dosier para un circuito rellenando el Excel plantilla.
    ''' - Siempre crea el .xlsx rellenado en la carpeta de dosieres.
    ''' - Si <paramref name="exportarPdf"/>, lo convierte a PDF via Excel (COM) con el
    '''   mismo nombre.
    ''' - Si no se pide Excel, se borra el .xlsx intermedio.
    ''' Devuelve la ruta base (sin extension) de los ficheros generados.
    ''' </summary>
    Public Function Generar(ByVal id_circuito As Integer, ByVal exportarExcel As Boolean, ByVal exportarPdf As Boolean, Optional ByVal soloClienteFaltas As Boolean = True) As String
        Dim metodos As New Funciones(_asunto, _auth_id, _id_cliente)

        ' --- Datos de cabecera del circuito ---
        Dim dt As DataTable = metodos.Consulta_datatable("SELECT c.id_circuito,
       IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito) AS tp,
       SUBSTRING_INDEX(IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito), '-', 1) AS sistema,
       IFNULL(rev.ordinal, 0) AS rev,
       DATE_FORMAT(IFNULL(rev.f_rev, NOW()), '%d/%m/%Y') AS f_rev,
       p.presion_prueba,
       p.id_prueba,
       t.nombre_prueba,
       f.cod_tipo_fluido_prueba_circuito AS fluido
FROM gstpr_wm_circuitos c
LEFT JOIN (SELECT id_circuito, MAX(ordinal) AS ordinal, MAX(f_crear) AS f_rev
           FROM DodoM_circuitos_revisiones WHERE f_eliminar IS NULL GROUP BY id_circuito) rev
       ON rev.id_circuito = c.id_circuito
LEFT JOIN DodoM_circuitos_datos_pruebas p ON p.id_circuito = c.id_circuito AND p.f_eliminar IS NULL
LEFT JOIN gstpr_wm_circuitos_tipo_pruebas t ON t.id_prueba = p.id_prueba
LEFT JOIN DodoM_circuitos_tipo_fluido_prueba_circuito f ON f.id_tipo_fluido_prueba_circuito = p.id_tipo_fluido_prueba_circuito
WHERE c.id_circuito = " & id_circuito)

        If dt.Rows.Count = 0 Then Throw New InvalidOperationException("Circuito no encontrado.")
        ' Only the first row is used, even if the test-data join returns several rows for the
        ' circuit.
        Dim cab As DataRow = dt.Rows(0)

        ' --- Uniones del circuito: lineas, area, P&ID y presion de diseno ---
        Dim joinUniones As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
        ' Grouping by line gives one row per line, with MAX choosing a single area, P&ID and
        ' design pressure.
        Dim dtUniones As DataTable = metodos.Consulta_datatable("SELECT CONVERT(l.linea USING latin1) AS linea,
       MAX(CONVERT(ll.origen USING latin1)) AS area,
       MAX(CONVERT(ll.pid USING latin1)) AS pid,
       MAX(ll.press_dis) AS press_dis
FROM gstpr_wm_circuitos c
" & joinUniones & "
INNER JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
        ON gi.id_isometrico = u.id_isometrico AND gi.f_eliminar IS NULL
INNER JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
LEFT JOIN DodoM_linelist_proceso ll ON ll.id_linea = l.id_linea AND ll.id_asunto = " & _asunto & "
WHERE c.id_circuito = " & id_circuito & "
GROUP BY l.id_linea")

        ' DISTINCT works over code, line, area and P&ID, so an isometric with several lines can
        ' appear more than once.
        Dim dtIso As DataTable = metodos.Consulta_datatable("SELECT DISTINCT CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico,
       CONVERT(l.linea USING latin1) AS linea,
       CONVERT(ll.origen USING latin1) AS area,
       CONVERT(ll.pid USING latin1) AS pid
FROM gstpr_wm_circuitos c
" & joinUniones & "
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
       ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea
LEFT JOIN DodoM_linelist_proceso ll ON ll.id_linea = l.id_linea AND ll.id_asunto = " & _asunto & "
WHERE c.id_circuito = " & id_circuito & "
ORDER BY cod_isometrico")

        ' --- Ciegas del circuito (hoja 12-BCS01 "Blind List") ---
        ' Cada ciega lleva plano + medida + rating + espesor requerido/real + junta +
        ' quien la inserto/retiro + observaciones.
        Dim dtCiegas As DataTable = metodos.Consulta_datatable("SELECT b.num_ciega, CONVERT(b.plano_linea USING latin1) AS plano_linea,
       CONVERT(b.medida USING latin1) AS medida, CONVERT(b.rating USING latin1) AS rating,
       CONVERT(b.espesor_requerido USING latin1) AS esp_req, CONVERT(b.espesor_real USING latin1) AS esp_real,
       CONVERT(b.junta USING latin1) AS junta,
       b.f_insertada, CONVERT(ei.nombre_completo USING latin1) AS nombre_ins,
       b.f_retirada, CONVERT(er.nombre_completo USING latin1) AS nombre_ret,
       CONVERT(b.observaciones USING latin1) AS observaciones
FROM DodoM_circuitos_ciegas b
LEFT JOIN empleados ei ON ei.cod_empleado = b.e_insertada
LEFT JOIN empleados er ON er.cod_empleado = b.e_retirada
WHERE b.f_eliminar IS NULL AND b.id_circuito = " & id_circuito & "
ORDER BY CAST(REPLACE(UPPER(b.num_ciega),'TB','') AS UNSIGNED), b.id_circ_ciega")

        ' --- Faltas del circuito (hoja 13-PL10 "Punch List") ---
        Dim filtroFaltasCliente As String = If(soloClienteFaltas, " AND fa.origen = 'CLIENTE'", "")
        ' With soloClienteFaltas left at its default, only entries whose origin is 'CLIENTE' are
        ' listed.
        Dim dtFaltas As DataTable = metodos.Consulta_datatable("SELECT CONVERT(fa.descripcion USING latin1) AS descripcion, fa.tipo_falta,
       fa.f_falta, fa.f_cierre,
       CONVERT((" & CircuitoReferencia.SqlExprAbiertaPorFalta("fa", "cc", "ea") & ") USING latin1) AS abierta_por,
       CONVERT(fa.origen USING latin1) AS origen
FROM DodoM_circuitos_faltas fa
INNER JOIN gstpr_wm_circuitos c ON c.id_circuito = fa.id_circuito AND c.f_eliminar IS NULL
" & CircuitoReferencia.SqlLeftJoinContratoClienteAsunto("c", "cc") & "
LEFT JOIN empleados ea ON ea.cod_empleado = fa.abierta_por
WHERE fa.f_eliminar IS NULL AND fa.id_circuito = " & id_circuito & filtroFaltasCliente & "
ORDER BY fa.f_falta, fa.id_circ_faltas")

        ' --- Derivados ---
        Dim tp As String = Convert.ToString(cab("tp"))
        ' The system is the text before the first '-' of the TP. For example, "ABC-001" gives
        ' "ABC"; without a dash it is the whole TP.
        Dim sistema As String = Convert.ToString(cab("sistema"))
        ' With no live revisions, rev is "0" and fRev is today's date, as the header query
        ' defaults them.
        Dim rev As String = Convert.ToString(cab("rev"))
        Dim fRev As String = Convert.ToString(cab("f_rev"))

        ' Areas y lineas (deduplicadas) de las uniones del circuito.
        Dim areas As New List(Of String)
        Dim lineas As New List(Of String)
        Dim presionMax As Double = 0
        For Each u As DataRow In dtUniones.Rows
            Dim ln = Convert.ToString(u("linea"))
            ' Lines and areas keep first-seen order, and the duplicate check is case-sensitive.
            If ln <> "" AndAlso Not lineas.Contains(ln) Then lineas.Add(ln)
            Dim ar = If(IsDBNull(u("area")), "", Convert.ToString(u("area")))
            If ar <> "" AndAlso Not areas.Contains(ar) Then areas.Add(ar)
            ' Presion de diseno mas alta del circuito.
            If Not IsDBNull(u("press_dis")) AndAlso Convert.ToDouble(u("press_dis")) > presionMax Then presionMax = Convert.ToDouble(u("press_dis"))
        Next
        ' For example, areas "U1" and "U2" give "U1 / U2"; with no areas it is an empty string.
        Dim areaCircuito As String = String.Join(" / ", areas)

        ' Tipo de prueba para los encabezados: PT (id 3) -> "Pneumatic Test";
        ' HT (id 1 o sin prueba) -> "Hydrotest"; el resto, su nombre.
        Dim idPrueba As Integer = If(IsDBNull(cab("id_prueba")), 0, Convert.ToInt32(cab("id_prueba")))
        ' Only id 3 counts as pneumatic. Every other test marks HT on the cover and in the report
        ' boxes, even when the heading shows another test name.
        Dim esPneumatica As Boolean = (idPrueba = 3)
        Dim tipoPruebaEncabezado As String
        If esPneumatica Then
            tipoPruebaEncabezado = "Pneumatic Test"
        ElseIf idPrueba = 1 OrElse idPrueba = 0 Then
            tipoPruebaEncabezado = "Hydrotest"
        Else
            tipoPruebaEncabezado = Convert.ToString(cab("nombre_prueba")).Replace("_", " ")
        End If

        ' Presion de prueba y fluido (DodoM_circuitos_datos_pruebas).
        ' El fluido queda como "Water" por defecto si no hay dato.
        Dim presionGarantizada As String = If(IsDBNull(cab("presion_prueba")), "", Convert.ToString(cab("presion_prueba")))
        Dim presionGarantizadaNum As Double
        ' A comma is read as the decimal separator, so "12,5" becomes 12.5. Text that does not
        ' parse is written as-is to H14.
        Dim presionEsNumero As Boolean = Double.TryParse(presionGarantizada.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, presionGarantizadaNum)
        Dim fluidoPrueba As String = If(IsDBNull(cab("fluido")) OrElse Convert.ToString(cab("fluido")) = "", "Water", Convert.ToString(cab("fluido")))

        ' --- Rutas de salida (se crea la carpeta si no existe) ---
        If Not Directory.Exists(RutaDosieres) Then Directory.CreateDirectory(RutaDosieres)
        ' Only slashes are replaced, so codes such as "A/B" and "A_B" map to the same file name
        ' and overwrite each other.
        Dim fichero As String = tp.Replace("/", "_").Replace("\", "_")
        Dim rutaXlsx As String = Path.Combine(RutaDosieres, fichero & ".xlsx")
        Dim rutaPdf As String = Path.Combine(RutaDosieres, fichero & ".pdf")

        ' --- Copiar plantilla y rellenar ---
        File.WriteAllBytes(rutaXlsx, My.Resources.tp_melmebex_tp0001)

        Using ed As New DocumentoXlsxEditor(rutaXlsx)
            ' Portada (hoja "Cover")
            ed.Escribir("Cover", "G17", tp)
            ed.Escribir("Cover", "G19", String.Join(" ; ", lineas))
            ed.Escribir("Cover", "G21", "")          ' Sin dato.
            ed.Escribir("Cover", "G23", sistema)
            ed.Escribir("Cover", "G25", rev)     ' Revision numero
            ed.Escribir("Cover", "M25", fRev)    ' Revision fecha
            ed.Escribir("Cover", "G29", areaCircuito)
            ed.Escribir("Cover", "E35", If(esPneumatica, "PT", "HT"))   ' Tipo de prueba realizada

            ' --- 1-Content Sheet ---
            ed.Escribir("1-Content Sheet", "H10", tipoPruebaEncabezado)
            ' A blank cell means no design pressure above zero was found among the circuit's
            ' lines.
            If presionMax > 0 Then ed.Escribir("1-Content Sheet", "H12", presionMax) Else ed.Escribir("1-Content Sheet", "H12", "")
            ed.Escribir("1-Content Sheet", "H14", If(presionEsNumero, presionGarantizadaNum, presionGarantizada))
            ed.Escribir("1-Content Sheet", "H16", fluidoPrueba)
            ' --- 2-Control List Test Pack ---
            ed.Escribir("2-Control List Test Pack", "F10", "AREA: " & areaCircuito)
            ed.Escribir("2-Control List Test Pack", "H16", tipoPruebaEncabezado)
            ed.Escribir("2-Control List Test Pack", "B17", fluidoPrueba)
            ed.Escribir("2-Control List Test Pack", "H17", "60 min")

            ' --- Lista de isometricos del circuito en 4-HT02B (A7:A36, max 30) ---
            Dim fIso As Integer = 7
            ' With no ISOs the upper bound is -1, so the loop does not run.
            For i As Integer = 0 To Math.Min(dtIso.Rows.Count, 30) - 1
                ed.Escribir("4-HT02B-Line List", "A" & fIso, Convert.ToString(dtIso.Rows(i)("cod_isometrico")))
                fIso += 1
            Next
            If dtIso.Rows.Count > 30 Then
                ' Rows 7 to 36 hold 30 codes. With more than 30, A36 is taken by the notice, so 29
                ' are listed. For example, 35 ISOs show 29 codes and "(+6 ...)".
                ed.Escribir("4-HT02B-Line List", "A36", "(+" & (dtIso.Rows.Count - 29) & " ISOs mas; ampliar HT02B)")
            End If

            ' Hoja 8-W53 (Golden Weld Report) -> TP
            ed.Escribir("8-W53-Golden Weld Report", "V7", tp)

            ' Hoja 11-W51T (Pressure Test Prep) -> LINE ID
            ed.Escribir("11-W51T-Pressure Test Prep", "D7", String.Join(" ; ", lineas))

            ' --- Hoja 12-BCS01 "Blind List" ---
            ' Se vacian las filas de dato 9-42 (numerando la columna A) y se rellena
            ' una ciega por fila desde la fila 9, hasta 34 ciegas. Si hay mas, se anota
            ' el exceso en U42. Las columnas D, G, K, M, N, Q-T quedan en blanco.
            For fIniBlind As Integer = 9 To 42
                For Each col As String In {"B", "C", "E", "F", "H", "I", "J", "L", "P", "U"}
                    ed.Escribir("12-BCS01-Blind List", col & fIniBlind, "")
                Next
                ' Column A is renumbered 1 to 34 whatever the number of blinds.
                ed.Escribir("12-BCS01-Blind List", "A" & fIniBlind, fIniBlind - 8)
            Next
            Dim fBlind As Integer = 9
            For i As Integer = 0 To Math.Min(dtCiegas.Rows.Count, 34) - 1
                Dim rc As DataRow = dtCiegas.Rows(i)
                ed.Escribir("12-BCS01-Blind List", "B" & fBlind, Convert.ToString(rc("plano_linea")))
                ed.Escribir("12-BCS01-Blind List", "C" & fBlind, Convert.ToString(rc("num_ciega")))
                ed.Escribir("12-BCS01-Blind List", "E" & fBlind, Convert.ToString(rc("medida")))
                ed.Escribir("12-BCS01-Blind List", "F" & fBlind, Convert.ToString(rc("rating")))
                ed.Escribir("12-BCS01-Blind List", "H" & fBlind, Convert.ToString(rc("esp_req")))
                ed.Escribir("12-BCS01-Blind List", "I" & fBlind, Convert.ToString(rc("esp_real")))
                ed.Escribir("12-BCS01-Blind List", "J" & fBlind, Convert.ToString(rc("junta")))
                ed.Escribir("12-BCS01-Blind List", "L" & fBlind, NombreFecha(rc, "nombre_ins", "f_insertada"))
                ed.Escribir("12-BCS01-Blind List", "P" & fBlind, NombreFecha(rc, "nombre_ret", "f_retirada"))
                ed.Escribir("12-BCS01-Blind List", "U" & fBlind, Convert.ToString(rc("observaciones")))
                fBlind += 1
            Next
            If dtCiegas.Rows.Count > 34 Then
                ' The notice replaces the observations of the 34th blind in U42 and counts only
                ' the blinds beyond 34. For example, 40 blinds give "(+6 ciegas mas)".
                ed.Escribir("12-BCS01-Blind List", "U42", "(+" & (dtCiegas.Rows.Count - 34) & " ciegas mas)")
            End If

            ' Hoja 13-PL10 (Punch List) -> faltas
            ed.Escribir("13-PL10-Punch List", "V4", DateTime.Now.ToString("dd/MM/yyyy"))
            Dim fPl As Integer = 12
            For i As Integer = 0 To Math.Min(dtFaltas.Rows.Count, 15) - 1
                Dim rf As DataRow = dtFaltas.Rows(i)
                ed.Escribir("13-PL10-Punch List", "D" & fPl, tp)
                ed.Escribir("13-PL10-Punch List", "F" & fPl, Convert.ToString(rf("descripcion")))
                ed.Escribir("13-PL10-Punch List", "H" & fPl, Convert.ToString(rf("tipo_falta")))
                ed.Escribir("13-PL10-Punch List", "I" & fPl, "05")
                ed.Escribir("13-PL10-Punch List", "J" & fPl, Convert.ToString(rf("abierta_por")))
                ed.Escribir("13-PL10-Punch List", "K" & fPl, Convert.ToString(rf("origen")))
                If Not IsDBNull(rf("f_falta")) Then ed.Escribir("13-PL10-Punch List", "L" & fPl, Convert.ToDateTime(rf("f_falta")).ToString("dd/MM/yyyy"))
                If Not IsDBNull(rf("f_cierre")) Then ed.Escribir("13-PL10-Punch List", "P" & fPl, Convert.ToDateTime(rf("f_cierre")).ToString("dd/MM/yyyy"))
                fPl += 1
            Next
            ' Rows 12 to 26 hold 15 entries. With more, only F26 is replaced, and the other cells
            ' of row 26 keep the 15th entry. For example, 20 entries give "(+6 ...)".
            If dtFaltas.Rows.Count > 15 Then ed.Escribir("13-PL10-Punch List", "F26", "(+" & (dtFaltas.Rows.Count - 14) & " faltas mas; ver modulo de faltas)")

            ' Hoja 14-W13 (Test Pressure Report) -> casillas PT (fila 5) / HT (fila 6)
            ' y presion de prueba en B20.
            ed.Escribir("14-W13-Test Pressure Report", "D5", If(esPneumatica, "X", ""))
            ed.Escribir("14-W13-Test Pressure Report", "D6", If(esPneumatica, "", "X"))
            ' The report uses the raw text plus " barg", not the parsed number.
            ed.Escribir("14-W13-Test Pressure Report", "B20", If(presionGarantizada <> "", presionGarantizada & " barg", ""))

            ' --- Hoja 14-W13: ISOMETRIC NUMBER + GASKET TAG + AREA + P&ID ---
            ' Caben 5 ISOs (filas 9-13); si hay mas, se pintan 4 y se avisa en la fila 13
            ' de que el resto esta en 4-HT02B.
            Dim dtIsosPintados As Integer = dtIso.Rows.Count
            ' With more than 5 ISOs, row 13 is kept for the notice. For example, 8 ISOs paint 4
            ' rows and the notice says "(+4 ...)".
            Dim isoPintadas As Integer = If(dtIsosPintados > 5, 4, Math.Min(dtIsosPintados, 5))

            ' Limpieza de la zona variable 9-13 antes de pintar.
            For fZ As Integer = 9 To 13
                For Each colZ As String In {"F", "J", "K", "M", "O"}
                    ed.Escribir("14-W13-Test Pressure Report", colZ & fZ, "")
                Next
            Next

            ' ISOMETRIC NUMBER (F) + GASKET TAG (J) + AREA (M) + P&ID (O)
            For i14 As Integer = 0 To isoPintadas - 1
                Dim iso14 As DataRow = dtIso.Rows(i14)
                Dim codIso14 As String = Convert.ToString(iso14("cod_isometrico"))
                Dim gasket14 As String = ""
                If codIso14.Contains("_") Then
                    ' The gasket tag is the text after the last underscore. For example,
                    ' "ISO-01_G3" gives "G3"; with no underscore it is blank.
                    gasket14 = codIso14.Substring(codIso14.LastIndexOf("_"c) + 1)
                End If
                Dim rowRepo14 As Integer = 9 + i14
                ed.Escribir("14-W13-Test Pressure Report", "F" & rowRepo14, codIso14)
                ed.Escribir("14-W13-Test Pressure Report", "J" & rowRepo14, gasket14)
                ed.Escribir("14-W13-Test Pressure Report", "M" & rowRepo14, If(IsDBNull(iso14("area")), "", Convert.ToString(iso14("area"))))
                ed.Escribir("14-W13-Test Pressure Report", "O" & rowRepo14, If(IsDBNull(iso14("pid")), "", Convert.ToString(iso14("pid"))))
            Next

            ' Aviso al pie con el resto de ISOs
            If dtIsosPintados > 5 Then
                ed.Escribir("14-W13-Test Pressure Report", "F13", "(+" & (dtIsosPintados - isoPintadas) & " ISOs: ver 4-HT02B-Line List)")
            End If

            ' --- Hoja 17-IC01 (Internal Cleaning) -> AREA ---
            ed.Escribir("17-IC01-Internal Cleaning", "M8", areaCircuito)

            ' --- Hoja 18-VE01 (Piping Check List) ---
            ed.Escribir("18-VE01-Piping Check List", "A10", "AREA   " & areaCircuito)

            ' --- Hoja 20 (Final alignment after Pressure Test) -> LINE Nr ---
            ed.Escribir("20- Final aligment after Pressu", "B16", tp)

            ' Hoja 21-BTC01 -> AREA
            ed.Escribir("21-BTC01-Bolt 1-2", "B6", "AREA " & areaCircuito)

            ed.Guardar()
        End Using

        ' --- PDF del dosier via Excel (COM), con el mismo nombre ---
        If exportarPdf Then ExportarPdfConExcel(rutaXlsx, rutaPdf)

        ' Si no se pidio Excel, el .xlsx rellenado no se queda en la carpeta.
        If Not exportarExcel Then
            ' A failed delete is ignored, so the .xlsx may stay on disk and the base path is still
            ' returned.
            Try : File.Delete(rutaXlsx) : Catch : End Try
        End If

        ' The returned path has no extension; if neither Excel nor PDF was requested, no file
        ' remains behind it.
        Return Path.Combine(RutaDosieres, fichero)
    End Function

    ''' <summary> "Nombre / dd/MM/yyyy" a partir de una fecha y el nombre de quien actuo. </summary>
    Private Function NombreFecha(ByVal r As DataRow, ByVal colNombre As String, ByVal colFecha As String) As String
        ' With no date the cell stays blank, even when a name exists.
        If IsDBNull(r(colFecha)) Then Return ""
        Dim f = Convert.ToDateTime(r(colFecha)).ToString("dd/MM/yyyy")
        Dim n = If(IsDBNull(r(colNombre)), "", Convert.ToString(r(colNombre))).Trim()
        ' When the name is blank, only the date is written.
        Return If(n <> "", n & " / " & f, f)
    End Function

    ''' <summary>
    ''' Convierte el Excel rellenado a PDF via automatizacion COM (repitiendo por si el
    ''' Excel aun estaba ocupado). Si COM no esta disponible lanza la excepcion.
    ''' </summary>
    Private Sub ExportarPdfConExcel(ByVal rutaXlsx As String, ByVal rutaPdf As String)
        Dim app As Excel.Application = Nothing
        Dim libro As Excel.Workbook = Nothing
        Dim libros As Excel.Workbooks = Nothing
        Try
            app = New Excel.Application()
            app.DisplayAlerts = False
            app.Visible = False
            ' Excel opens the workbook read-only, with links not updated and the read-only
            ' recommendation ignored, so no prompt can stop the hidden instance.
            ComRetry(Sub() libros = app.Workbooks)
            ComRetry(Sub() libro = libros.Open(rutaXlsx, 0, True, , , , True))
            ComRetry(Sub() libro.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, rutaPdf))
            ComRetry(Sub() libro.Close(False))
            ' Clearing the reference after a successful close keeps Finally from closing the same
            ' workbook a second time.
            Runtime.InteropServices.Marshal.ReleaseComObject(libro)
            libro = Nothing
        Finally
            ' If Open failed, libro is still Nothing, and only the Workbooks collection and the
            ' Excel instance are released.
            If libro IsNot Nothing Then
                Try : libro.Close(False) : Catch : End Try
                Runtime.InteropServices.Marshal.ReleaseComObject(libro)
            End If
            If libros IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(libros)
            End If
            If app IsNot Nothing Then
                Try : app.Quit() : Catch : End Try
                Runtime.InteropServices.Marshal.ReleaseComObject(app)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Repite una llamada COM cuando el Excel esta ocupado. Espera un poco mas cada
    ''' intento y, agotados los reintentos, deja salir la ultima excepcion.
    ''' </summary>
    Private Sub ComRetry(ByVal accion As Action)
        ' Every pass either returns or throws, so the loop never ends silently without having run
        ' the action.
        For intento As Integer = 1 To 12
            Try
                accion.Invoke()
                Return
            Catch ex As Runtime.InteropServices.COMException When intento < 12 AndAlso (ex.ErrorCode = &H800AC472 OrElse ex.ErrorCode = &H80010001 OrElse ex.ErrorCode = &H8001010A)
                ' The wait grows and then stays flat: 250, 500, 750 and then 1000 ms per attempt.
                ' Over 11 retries that adds up to about 9.5 s before giving up.
                Threading.Thread.Sleep(250 * Math.Min(intento, 4))
            End Try
        Next
    End Sub

End Class
