' Builds a per-circuit Excel cover sheet and, optionally, a PDF of it. Generar loads the client's
' Excel template, falling back to an embedded resource when no physical file resolves. It then
' copies the template to a file named after the circuit's TP code. ConstruirContexto queries the
' circuit, its latest revision, its test data and its lines into a case-insensitive key map, and
' the template fills the copy from that map. Every failure path returns a Resultado whose Aviso
' explains the problem; no exceptions are raised except from the template copy, apply and export
' steps.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Globalization
Imports System.IO

Public Class CircuitoDosierCoverDoc

    Private Const RutaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"

    ''' <summary>
    ''' The three identifiers are fixed at construction and reused for every Generar call, both as
    ''' integers and as invariant-culture strings for Funciones.
    ''' </summary>
    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer)
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
    End Sub

    ''' <summary>
    ''' Outcome of one generation: the paths stay empty when that output was not produced, and Aviso
    ''' is empty only on full success.
    ''' </summary>
    Public Class Resultado
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
        Public Property Aviso As String = ""
    End Class

    ''' <summary>
    ''' Returns early with only Aviso set when the template or circuit is missing. The steps run in
    ''' a fixed order: resolve the template, read the data, copy, fill, then export. A missing
    ''' circuit is detected after the fallback template may already have been written out.
    ''' </summary>
    Public Function Generar(idCircuito As Integer, codPlantilla As String,
                            Optional exportarPdf As Boolean = True) As Resultado

        Dim fn As New Funciones(_asunto.ToString(CultureInfo.InvariantCulture),
                                _authId.ToString(CultureInfo.InvariantCulture),
                                _idCliente.ToString(CultureInfo.InvariantCulture))

        Dim doc = DocumentoPlantillaXlsx.Cargar(fn, codPlantilla, _asunto, _idCliente)
        If doc Is Nothing Then
            Return New Resultado With {.Aviso = "No hay plantilla Excel '" & codPlantilla & "' para este cliente/obra."}
        End If

        Dim rutaSrc = doc.ResolverRutaFisica(fn, _asunto, _authId, _idCliente)
        ' With no resolvable physical file, the embedded resource bytes are written as "_src_"
        ' plus the template's file name in the output folder and used as the source instead.
        If rutaSrc = "" Then
            Try
                Dim bytes = My.Resources.tp_melmebex_tp0001
                If bytes Is Nothing OrElse bytes.Length = 0 Then
                    Dim src0 = If(doc.IdUpload.HasValue AndAlso doc.IdUpload.Value > 0,
                                 "upload #" & doc.IdUpload.Value.ToString(CultureInfo.InvariantCulture),
                                 doc.RutaRelativa)
                    Return New Resultado With {.Aviso = "No se encuentra el fichero de plantilla: " & src0}
                End If
                If Not Directory.Exists(RutaSalida) Then Directory.CreateDirectory(RutaSalida)
                rutaSrc = Path.Combine(RutaSalida, "_src_" & Path.GetFileName(doc.RutaRelativa))
                File.WriteAllBytes(rutaSrc, bytes)
            Catch ex As Exception
                Return New Resultado With {.Aviso = "Plantilla no disponible: " & ex.Message}
            End Try
        End If

        Dim ctx = ConstruirContexto(fn, idCircuito)
        Dim tp = Convert.ToString(ctx("TP"))
        ' ConstruirContexto sets TP to "" when the query returns no row, so an empty TP is the
        ' not-found signal.
        If String.IsNullOrWhiteSpace(tp) Then
            Return New Resultado With {.Aviso = "Circuito no encontrado."}
        End If

        If Not Directory.Exists(RutaSalida) Then Directory.CreateDirectory(RutaSalida)

        Dim nombre As String = "Cover_" & Limpiar(tp)
        Dim rutaXlsx As String = Path.Combine(RutaSalida, nombre & ".xlsx")
        Dim rutaPdf As String = Path.Combine(RutaSalida, nombre & ".pdf")

        ' Overwrites any earlier cover for the same TP, so regenerating a circuit replaces its
        ' files.
        File.Copy(rutaSrc, rutaXlsx, True)

        doc.Aplicar(rutaXlsx, ctx)

        Dim res As New Resultado With {.RutaXlsx = rutaXlsx}
        If exportarPdf Then
            Dim okPdf As Boolean
            ' A named PDF sheet exports just that sheet; otherwise the whole workbook is exported.
            ' A failed export keeps RutaXlsx and reports the failure through Aviso.
            If doc.HojaPdf <> "" Then
                okPdf = DocumentoPdf.ExportarHoja(rutaXlsx, doc.HojaPdf, rutaPdf)
            Else
                okPdf = DocumentoPdf.Exportar(rutaXlsx, rutaPdf)
            End If
            If okPdf Then
                res.RutaPdf = rutaPdf
            Else
                res.Aviso = "Cover xlsx generado; Excel no pudo exportar la hoja a PDF."
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Keys are case-insensitive, so the template can refer to "tp" or "TP" alike. The test join
    ''' can yield several rows, but only the first row is used.
    ''' </summary>
    Private Function ConstruirContexto(fn As Funciones, idCircuito As Integer) As Dictionary(Of String, Object)
        Dim map As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' TP is the trimmed nomenclatura, or cod_circuito when that is blank, and SISTEMA is its
        ' text before the first '-'. For example, "ABC-101" gives "ABC". A circuit with no
        ' revision gets rev 0 and today's date.
        Dim sqlCir = "SELECT c.id_circuito,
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
LEFT JOIN DodoM_circuitos_tipo_fluido_prueba_circuito f
       ON f.id_tipo_fluido_prueba_circuito = p.id_tipo_fluido_prueba_circuito
WHERE c.id_circuito = " & idCircuito

        Dim dt = fn.Consulta_datatable(sqlCir)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            map("TP") = ""
            Return map
        End If

        Dim r = dt.Rows(0)

        Dim ujSel As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
        Dim dtLin = fn.Consulta_datatable("SELECT CONVERT(l.linea USING latin1) AS linea,
       MAX(CONVERT(ll.origen USING latin1)) AS area,
       MAX(ll.press_dis) AS press_dis
FROM gstpr_wm_circuitos c
" & ujSel & "
INNER JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
        ON gi.id_isometrico = u.id_isometrico AND gi.f_eliminar IS NULL
INNER JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
LEFT JOIN DodoM_linelist_proceso ll ON ll.id_linea = l.id_linea AND ll.id_asunto = " & _asunto & "
WHERE c.id_circuito = " & idCircuito & "
GROUP BY l.id_linea")

        ' Line and area names are de-duplicated in query order, and the highest design pressure is
        ' kept. For example, rows at 10.5 and 16 give 16.
        Dim lineas As New List(Of String)
        Dim areas As New List(Of String)
        Dim pDis = 0.0
        If dtLin IsNot Nothing Then
            For Each lr As DataRow In dtLin.Rows
                Dim lin = Convert.ToString(lr("linea"))
                If lin <> "" AndAlso Not lineas.Contains(lin) Then lineas.Add(lin)
                Dim ar = If(IsDBNull(lr("area")), "", Convert.ToString(lr("area")))
                If ar <> "" AndAlso Not areas.Contains(ar) Then areas.Add(ar)
                If Not IsDBNull(lr("press_dis")) AndAlso Convert.ToDouble(lr("press_dis")) > pDis Then
                    pDis = Convert.ToDouble(lr("press_dis"))
                End If
            Next
        End If

        ' A null test id counts as 0, which yields Hydrotest. Only id 3 is pneumatic, so every
        ' other id gets the abbreviation HT, even when its own name is used.
        Dim idPrueba = If(IsDBNull(r("id_prueba")), 0, Convert.ToInt32(r("id_prueba")))
        Dim esPt = (idPrueba = 3)
        Dim nombrePrueba As String
        If esPt Then
            nombrePrueba = "Pneumatic Test"
        ElseIf idPrueba = 1 OrElse idPrueba = 0 Then
            nombrePrueba = "Hydrotest"
        Else
            nombrePrueba = Convert.ToString(r("nombre_prueba")).Replace("_", " ")
        End If
        Dim presPrueba = If(IsDBNull(r("presion_prueba")), "", Convert.ToString(r("presion_prueba")))
        Dim fluidoV = If(IsDBNull(r("fluido")) OrElse
                         Convert.ToString(r("fluido")) = "", "Water", Convert.ToString(r("fluido")))

        map("TP") = Convert.ToString(r("tp"))
        map("SISTEMA") = Convert.ToString(r("sistema"))
        map("REV") = Convert.ToString(r("rev"))
        map("F_REV") = Convert.ToString(r("f_rev"))
        map("LINEAS") = String.Join(" ; ", lineas)
        map("AREA") = String.Join(" / ", areas)
        map("TIPO_PRUEBA_ABREV") = If(esPt, "PT", "HT")
        map("TIPO_PRUEBA") = nombrePrueba
        map("MEDIO") = fluidoV

        ' A design pressure of zero, or no pressure at all, becomes an empty string rather than 0.
        If pDis > 0 Then
            map("PRESS_DIS") = pDis
        Else
            map("PRESS_DIS") = ""
        End If

        Dim dpr As Double
        ' A comma is read as the decimal point, so "12,5" is stored as the number 12.5. A value
        ' such as "1.000,5" fails to parse and stays as text.
        If Double.TryParse(presPrueba.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, dpr) Then
            map("PRESS_PRUEBA") = dpr
        Else
            map("PRESS_PRUEBA") = presPrueba
        End If

        Return map
    End Function

    ''' <summary>
    ''' Makes TP usable as a file name: null becomes "", and invalid characters plus both slashes
    ''' become '_'. For example, "TP/01" becomes "TP_01".
    ''' </summary>
    Private Shared Function Limpiar(s As String) As String
        Dim r = If(s, "")
        For Each ch In Path.GetInvalidFileNameChars()
            r = r.Replace(ch, "_"c)
        Next
        Return r.Replace("/"c, "_"c).Replace("\"c, "_"c)
    End Function

End Class
