Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO

''' <summary>
''' Blind list del circuito: la lista de todas las ciegas del circuito. Se genera
''' con el formato de documento BLINDLIST del cliente (DodoM_doc_formato), que
''' fija las columnas, su orden y su cabecera.
''' </summary>
Public Class CircuitoBlindListDoc
    ''' <summary>
    ''' The file name depends only on the circuit label, so regenerating a circuit targets the same
    ''' paths.
    ''' </summary>
    Private Const RutaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"
    Private ReadOnly _asunto As Integer, _authId As Integer, _idCliente As Integer

    Public Sub New(asunto As Integer, authId As Integer, idCliente As Integer)
        _asunto = asunto : _authId = authId : _idCliente = idCliente
    End Sub

    ''' <summary>Genera la blind list de un circuito (xlsx y, opcionalmente, pdf). Si
    ''' el circuito aún no tiene discos ciegos, lo avisa en el resultado y no genera
    ''' nada.</summary>
    Public Function Generar(idCircuito As Integer, exportarPdf As Boolean) As Resultado
        Dim fn As New Funciones(CStr(_asunto), CStr(_authId), CStr(_idCliente))

        ' Formato del documento BLINDLIST para este cliente.
        Dim formato = DocumentoFormato.Cargar(fn, "BLINDLIST", _asunto, _idCliente)
        ' With no format the method returns before touching the disk.
        If formato Is Nothing Then Return New Resultado With {.Aviso = "Este cliente no tiene definido el formato de blind list. Se da de alta en DodoM_doc_formato (BLINDLIST)."}

        ' Página y orientación: prevalece lo que se haya fijado en la pantalla.
        formato.AplicarPreferenciaPaginaSeccion(fn, "BLINDLIST")

        ' The label is nomenclatura when it is not blank, otherwise cod_circuito.
        Dim tp As String = fn.Consulta_string(
            "SELECT IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito) AS tp FROM gstpr_wm_circuitos c WHERE c.id_circuito = " & idCircuito, "tp")
        If String.IsNullOrWhiteSpace(tp) Then Return New Resultado With {.Aviso = "No se ha encontrado el circuito."}

        ' Los datos de cada ciega (cruzando con los empleados para inserta/retira).
        Dim dt As DataTable = LeerCiegas(fn, idCircuito)
        ' A circuit with no live blinds produces no files.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New Resultado With {.Aviso = "El circuito " & tp & " no tiene discos ciegos registrados."}

        If Not Directory.Exists(RutaSalida) Then Directory.CreateDirectory(RutaSalida)

        ' For example, label "TP/01" gives "BlindList_TP_01.xlsx".
        Dim baseNombre As String = "BlindList_" & LimpiarNombre(tp), rutaXls As String = Path.Combine(RutaSalida, baseNombre & ".xlsx"), rutaPdf As String = Path.Combine(RutaSalida, baseNombre & ".pdf")

        ' The count uses the current culture's digit grouping; the date is always dd/MM/yyyy.
        Dim titulo As String = "Test pack " & tp & "  ·  " & dt.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " blinds  ·  " & DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture)
        DocumentoTabular.Generar(formato, dt, titulo, rutaXls)

        Dim res As New Resultado With {
            .RutaXlsx = rutaXls,
            .Filas = dt.Rows.Count
        }
        If exportarPdf Then
            If DocumentoPdf.Exportar(rutaXls, rutaPdf) Then
                res.RutaPdf = rutaPdf
            Else
                ' The result keeps RutaXlsx, so callers get the spreadsheet even when this warning
                ' is set.
                res.Aviso = "El xlsx está generado, pero Excel no ha podido convertirlo a PDF."
            End If
        End If
        Return res
    End Function

    ''' <summary>Las ciegas con sus datos, ordenadas por número de ciega ("TB01" -> 1).
    ''' Inserta y retira salen con el nombre del empleado y la fecha dd/MM/yyyy.</summary>
    Private Shared Function LeerCiegas(fn As Funciones, idCircuito As Integer) As DataTable
        ' Blinds are ordered by the number left after stripping "TB", so TB2 comes before TB10. A
        ' blank or non-numeric remainder casts to 0 and sorts first, and id_circ_ciega breaks
        ' ties.
        Return fn.Consulta_datatable(
            "SELECT CONVERT(b.num_ciega USING latin1) AS num_ciega,
                    CONVERT(b.plano_linea USING latin1) AS plano_linea,
                    CONVERT(b.medida USING latin1) AS medida,
                    CONVERT(b.rating USING latin1) AS rating,
                    CONVERT(b.espesor_requerido USING latin1) AS esp_req,
                    CONVERT(b.espesor_real USING latin1) AS esp_real,
                    CONVERT(b.junta USING latin1) AS junta,
                    TRIM(CONCAT(
                        IFNULL(CONVERT(ei.nombre_completo USING latin1), ''),
                        IF(b.f_insertada IS NULL, '', CONCAT(' ', DATE_FORMAT(b.f_insertada, '%d/%m/%Y')))
                    )) AS insertada,
                    TRIM(CONCAT(
                        IFNULL(CONVERT(er.nombre_completo USING latin1), ''),
                        IF(b.f_retirada IS NULL, '', CONCAT(' ', DATE_FORMAT(b.f_retirada, '%d/%m/%Y')))
                    )) AS retirada,
                    CONVERT(b.observaciones USING latin1) AS observaciones
             FROM DodoM_circuitos_ciegas b
             LEFT JOIN empleados ei ON ei.cod_empleado = b.e_insertada
             LEFT JOIN empleados er ON er.cod_empleado = b.e_retirada
             WHERE b.f_eliminar IS NULL AND b.id_circuito = " & idCircuito & "
             ORDER BY CAST(REPLACE(UPPER(IFNULL(b.num_ciega,'')),'TB','') AS UNSIGNED), b.id_circ_ciega")
    End Function

    Private Shared Function LimpiarNombre(texto As String) As String
        Dim n As String = If(texto, "").Trim()
        ' Every invalid character becomes "_", so different labels can map to the same file name.
        For Each ch As Char In Path.GetInvalidFileNameChars
            n = n.Replace(ch, "_"c)
        Next
        Return n
    End Function

    Public Class Resultado
        Public Property RutaXlsx As String = ""
        Public Property RutaPdf As String = ""
        Public Property Filas As Integer
        Public Property Aviso As String = ""
    End Class

End Class
