Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

''' <summary>
''' Motor del "line list" por circuito/test pack. Sale con el
''' <b>mismo formato que el line list que entrega el cliente</b> (definido en
''' <c>DodoM_doc_formato</c>).
'''
''' <h3>De dónde salen las columnas</h3>
''' No hay lista fija de columnas que mantener. Una línea entra en el circuito a través de
''' un isométrico que tiene <c>gstpr_wm_datos_caracteristicas_isometrico_generales.linea</c>
''' apuntando a su registro en <c>gstpr_iso_linea</c>. De ahí se toma el line list del
''' cliente (<c>DodoM_linelist_proceso</c>), con las columnas que pide el formato de entrega.
''' </summary>
Public Class CircuitoLineListDoc

    ''' <summary>Carpeta de salida del dosier (en local).</summary>
    Private Const RutaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"

    ''' <summary>ID del formato del line list, tal y como lo asigna DodoM_doc_formato.</summary>
    Private Const CodFormatoLineList As String = "LINELIST"

    ''' <summary>
    ''' Set once in the constructor. Every query in this class filters on _asunto, and the format
    ''' lookup uses _asunto and _idCliente.
    ''' </summary>
    Private ReadOnly _asunto As Integer
    Private ReadOnly _authId As Integer
    Private ReadOnly _idCliente As Integer

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer)
        _asunto = asunto
        _authId = authId
        _idCliente = idCliente
    End Sub

    Public Class Resultado
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
        Public Property Filas As Integer
        Public Property Aviso As String = ""
    End Class

    ' ------------------------------------------------------------------------------
    ' GENERACIÓN
    ' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Lee el formato, consulta las columnas que pide y vuelca el documento.
    ''' </summary>
    Public Function Generar(idCircuito As Integer, exportarPdf As Boolean) As Resultado
        Dim fn As New Funciones(_asunto, _authId, _idCliente)

        ' 1) Formato de entrega del cliente para el line list.
        '    Si no existe, se da de alta en DodoM_doc_formato, no en el programa.
        Dim formato As DocumentoFormato = DocumentoFormato.Cargar(fn, CodFormatoLineList, _asunto, _idCliente)
        ' With no format nothing is written. Only Aviso is filled, so the paths stay "" and Filas
        ' stays 0.
        If formato Is Nothing Then
            Return New Resultado() With {.Aviso =
                "Este cliente no tiene definido el formato del fichero de líneas. Se da de alta en DodoM_doc_formato, sin tocar el programa."}
        End If
        formato.AplicarPreferenciaPaginaSeccion(fn, CodFormatoLineList)

        ' 2) Nombre del test pack.
        Dim tp As String = fn.Consulta_string(
            "SELECT IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito) AS tp " &
            "FROM gstpr_wm_circuitos c WHERE c.id_circuito = " & idCircuito, "tp")
        ' The query falls back to cod_circuito when nomenclatura is NULL or blank. So an empty
        ' value here means the circuit id matched no row.
        If String.IsNullOrWhiteSpace(tp) Then Return New Resultado() With {.Aviso = "No se ha encontrado el circuito."}

        ' 3) Los datos del circuito: columnas pedidas.
        Dim datos As DataTable = LeerLineas(fn, formato, idCircuito)
        ' LeerLineas uses INNER JOINs, so lines without a DodoM_linelist_proceso row for this
        ' asunto drop out. A circuit whose lines have none of them gets no file at all.
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then
            Return New Resultado() With {.Aviso =
                "El circuito " & tp & " no tiene ninguna línea con line list importado."}
        End If

        ' 4) Volcar el documento: misma construcción que el resto del dosier, con un
        '    subtítulo propio.
        If Not Directory.Exists(RutaSalida) Then Directory.CreateDirectory(RutaSalida)
        ' The name depends only on tp. Regenerating the same test pack reuses the same xlsx and
        ' pdf paths.
        Dim baseNombre As String = "LineList_" & LimpiarNombre(tp)
        Dim rutaXlsx As String = Path.Combine(RutaSalida, baseNombre & ".xlsx")
        Dim rutaPdf As String = Path.Combine(RutaSalida, baseNombre & ".pdf")

        Dim subtituloDoc As String = Subtitulo(tp, datos)
        DocumentoTabular.Generar(formato, datos, subtituloDoc, rutaXlsx)

        Dim res As New Resultado() With {.RutaXlsx = rutaXlsx, .Filas = datos.Rows.Count}
        If exportarPdf Then
            If DocumentoPdf.Exportar(rutaXlsx, rutaPdf) Then
                res.RutaPdf = rutaPdf
            Else
                ' The xlsx is still reported in RutaXlsx. Only RutaPdf stays empty.
                res.Aviso = "El xlsx está generado, pero Excel no ha podido convertirlo a PDF."
            End If
        End If
        Return res
    End Function

    ' ------------------------------------------------------------------------------
    ' LECTURA
    ' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Una fila por línea del circuito, con las columnas del formato de entrega.
    ''' </summary>
    Private Function LeerLineas(fn As Funciones, formato As DocumentoFormato,
                                idCircuito As Integer) As DataTable
        ' Columnas fijas de la línea más las del formato que existen en DodoM_linelist_proceso.
        Dim colsLinea As New List(Of String) From {"linea_norm", "unidad", "cod_fluido", "num_linea"}
        ' Only requested fields that exist in DodoM_linelist_proceso are added. The regex keeps
        ' names to letters, digits and underscore because they are pasted into the SELECT between
        ' backticks. A name already in the fixed list, in any case, is skipped so it is not
        ' selected twice.
        For Each c In DocumentoFormato.CamposExistentes(fn, "DodoM_linelist_proceso", formato.CamposPedidos())
            If Regex.IsMatch(c, "^[A-Za-z0-9_]+$") AndAlso
               Not colsLinea.Contains(c, StringComparer.OrdinalIgnoreCase) Then colsLinea.Add(c)
        Next
        ' For {linea_norm, unidad, cod_fluido, num_linea, rev} this gives "ll.`linea_norm`,
        ' ll.`unidad`, ll.`cod_fluido`, ll.`num_linea`, ll.`rev`". The query's DISTINCT works on
        ' these columns. Several joints or isometrics reaching the same line therefore collapse
        ' into one row.
        Dim colsSelect As String = String.Join(", ", colsLinea.Select(Function(c) "ll.`" & c & "`"))

        ' El circuito no liga con el line list por el spool, sino por la cadena
        ' circuito -> union -> isometrico -> linea de la norma (gstpr_iso_linea).
        Dim subU As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")

        ' Cada línea de cada isométrico del circuito, sin repetir.
        Return fn.Consulta_datatable(
            "SELECT DISTINCT " & colsSelect & "
             FROM gstpr_wm_circuitos c
             " & subU & "
             INNER JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi
                     ON gi.id_isometrico = u.id_isometrico AND gi.f_eliminar IS NULL
             INNER JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL
             INNER JOIN DodoM_linelist_proceso ll
                     ON ll.id_linea = l.id_linea AND ll.id_asunto = " & _asunto & "
             WHERE c.id_circuito = " & idCircuito & "
             ORDER BY ll.unidad, ll.cod_fluido, ll.num_linea")
    End Function

    ' ------------------------------------------------------------------------------
    ' AUXILIARES
    ' ------------------------------------------------------------------------------
    Private Shared Function Subtitulo(tp As String, datos As DataTable) As String
        ' The count uses the current culture's thousands separator. A full subtitle reads "Test
        ' pack TP-01  ·  1.234 líneas  ·  line list rev. A / B  ·  dd/MM/yyyy".
        Dim partes As New List(Of String) From {
            "Test pack " & tp,
            datos.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " líneas"}
        If datos.Columns.Contains("rev") Then
            ' NULL and blank revisions are dropped, repeats removed and the rest sorted. If none
            ' remain, the revision part is left out.
            Dim revs As List(Of String) = datos.Rows.Cast(Of DataRow)() _
                .Where(Function(r) Not IsDBNull(r("rev"))) _
                .Select(Function(r) Convert.ToString(r("rev")).Trim()) _
                .Where(Function(s) s <> "").Distinct().OrderBy(Function(s) s).ToList()
            If revs.Count > 0 Then partes.Add("line list rev. " & String.Join(" / ", revs))
        End If
        ' This is the generation date, not a date taken from the data.
        partes.Add(Date.Today.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture))
        Return String.Join("  ·  ", partes)
    End Function

    Private Shared Function LimpiarNombre(texto As String) As String
        Dim s As String = If(texto, "").Trim()
        ' Each character that Windows rejects in a file name becomes "_", so "TP/01" turns into
        ' "TP_01".
        For Each c As Char In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

End Class
