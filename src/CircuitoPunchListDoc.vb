Imports System.Globalization
Imports System.IO
Imports System.Linq

''' <summary>
''' Motor del "punch list": listado de las faltas (no conformidades) de un circuito
''' o de todo el asunto.
''' <h3>Forma del documento: plantilla de cliente o formato de entrega</h3>
''' Primero se intenta sacar con la <b>plantilla branded de MELMEBEX</b> (código <see cref="CodPlantillaPunchList"/>):
''' se copia tal cual y se le meten los datos donde el cliente los espera, DENTRO
''' del bloque de faltas (DocumentoPlantillaBanda + las marcas de rol).
''' Si no hay plantilla, no tiene fichero subido o no se puede rellenar, se genera
''' con el formato de entrega del cliente (<c>DodoM_doc_formato</c>).
''' </summary>
Public Class CircuitoPunchListDoc

    ''' <summary>Carpeta de salida del punch list de un circuito.</summary>
    Private Const RutaSalida As String = "C:\Solvirel_dodom\Control_Calidad\Circuitos\Dosieres\"

    ''' <summary>ID de plantilla: punch list de MELMEBEX.</summary>
    Public Const CodPlantillaPunchList As String = "PUNCHLIST_MELMEBEX"

    ''' <summary>Carpeta de salida del punch list de todo el asunto.</summary>
    Private Const RutaListas As String = "C:\Solvirel_dodom\Control_Calidad\Listas_Faltas\"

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
    ''' <summary>Punch list de un circuito concreto.</summary>
    Public Function Generar(idCircuito As Integer, exportarPdf As Boolean, Optional soloCliente As Boolean = True) As Resultado
        ' The circuit scope requires a positive id. GenerarInterno treats 0 or less as the whole
        ' asunto.
        Return GenerarInterno(idCircuito, exportarPdf, RutaSalida, soloCliente)
    End Function

    ''' <summary> Punch list de TODAS las faltas del asunto (no uno por circuito)</summary>
    Public Function GenerarAsunto(exportarPdf As Boolean, Optional soloCliente As Boolean = True) As Resultado
        ' 0 selects the asunto scope. The output goes to RutaListas instead of the circuit folder.
        Return GenerarInterno(0, exportarPdf, RutaListas, soloCliente)
    End Function

    ''' <summary>Punch list del asunto con su PDF (botón Imprimir de la pestaña de faltas).</summary>
    Public Function GenerarPunchList(soloCliente As Boolean) As Resultado
        Return GenerarAsunto(True, soloCliente)
    End Function

    Private Function GenerarInterno(idCircuito As Integer, exportarPdf As Boolean, carpeta As String, soloCliente As Boolean) As Resultado
        Dim fn As New Funciones(_asunto, _authId, _idCliente)

        ' 0) Formato de entrega del cliente.
        Dim formato As DocumentoFormato = DocumentoFormato.Cargar(fn, "PUNCHLIST", _asunto, _idCliente)
        If formato Is Nothing Then
            Return New Resultado() With {.Aviso =
                "Este cliente no tiene definido el formato de punch list. Se da de alta en DodoM_doc_formato (PUNCHLIST)."}
        End If
        formato.AplicarPreferenciaPaginaSeccion(fn, "PUNCHLIST")

        ' 1) Nombre del alcance (test pack; para un punch list de asunto, 'ASUNTO').
        Dim tp As String = "ASUNTO"
        ' In asunto scope tp stays "ASUNTO". It is used in the file name, and the template header
        ' then gets an empty TP.
        If idCircuito > 0 Then
            tp = fn.Consulta_string(
                "SELECT " & CircuitoReferencia.SqlReferenciaInterna("c") & " AS tp " &
                "FROM gstpr_wm_circuitos c WHERE c.id_circuito = " & idCircuito, "tp")
            If String.IsNullOrWhiteSpace(tp) Then Return New Resultado() With {.Aviso = "No se ha encontrado el circuito."}
        End If

        ' 2) Las faltas, en el orden tradicional.
        Dim datos As DataTable = LeerFaltas(fn, idCircuito, soloCliente)
        ' The message depends on scope and on soloCliente. Nothing is written when there are no
        ' faults.
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then
            Return New Resultado() With {.Aviso = If(idCircuito > 0,
                "El circuito " & tp & " no tiene faltas " & If(soloCliente, "del cliente ", "") & "registradas.",
                "No hay faltas " & If(soloCliente, "del cliente ", "") & "registradas en el asunto.")}
        End If

        ' 3) Salida, como los demás listados.
        If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
        ' _CLIENTE and _TODAS keep the two variants of the same scope from overwriting each other.
        Dim sufijo As String = If(soloCliente, "_CLIENTE", "_TODAS")
        ' Only asunto lists get the invariant yyyy-MM-dd stamp, as in
        ' "PunchList_ASUNTO_TODAS_yyyy-MM-dd". That gives one file per day, while a circuit always
        ' reuses its own path.
        Dim baseNombre As String = "PunchList_" & LimpiarNombre(tp) & sufijo &
                                   If(idCircuito <= 0, "_" & Date.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), "")
        Dim rutaXlsx As String = Path.Combine(carpeta, baseNombre & ".xlsx")
        Dim rutaPdf As String = Path.Combine(carpeta, baseNombre & ".pdf")

        Dim alcance As String = If(idCircuito > 0, "Test pack " & tp, "Asunto " & _asunto.ToString(CultureInfo.InvariantCulture))
        Dim subtitulo As String = alcance & "  ·  " & If(soloCliente, "faltas cliente", "todas las faltas") &
                                  "  ·  " & datos.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) &
                                  " faltas  ·  " & Date.Today.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture)

        ' ¿Hay plantilla branded? Se prueba a llenar el formulario del cliente
        ' (bloque de faltas de la plantilla, con sus marcas de rol) sobre una
        ' copia de la plantilla; si no se puede, se usa el formato de entrega.
        Dim avisoPlantilla As String = ""
        ' The template is tried first, and the tabular format writes to the same rutaXlsx only
        ' when it reports False. subtitulo is used only by the tabular path.
        If Not TryGenerarConPlantilla(fn, idCircuito, tp, datos, rutaXlsx, avisoPlantilla) Then
            DocumentoTabular.Generar(formato, datos, subtitulo, rutaXlsx)
        End If

        ' Aviso carries the template's message even when the template succeeded or when the
        ' fallback ran.
        Dim res As New Resultado() With {.RutaXlsx = rutaXlsx, .Filas = datos.Rows.Count, .Aviso = avisoPlantilla}
        If exportarPdf Then
            If DocumentoPdf.Exportar(rutaXlsx, rutaPdf) Then
                res.RutaPdf = rutaPdf
            Else
                ' A PDF failure replaces any template message already in Aviso.
                res.Aviso = "El xlsx está generado, pero Excel no ha podido convertirlo a PDF."
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Intenta volcar el documento en la plantilla branded del cliente.
    ''' True si ha quedado hecho en <paramref name="rutaXlsx"/>; False si hay que emitir
    ''' con el formato interno (no hay plantilla para este cliente, no hay fichero subido
    ''' o no se ha podido rellenar).
    ''' </summary>
    Private Function TryGenerarConPlantilla(fn As Funciones, idCircuito As Integer, tp As String,
                                            datos As DataTable, rutaXlsx As String,
                                            ByRef aviso As String) As Boolean
        ' Reset first, so a False with empty aviso means a silent fallback: no template, or a
        ' template without a band.
        aviso = ""
        Dim plantilla As DocumentoPlantillaXlsx
        Try
            plantilla = DocumentoPlantillaXlsx.Cargar(fn, CodPlantillaPunchList, _asunto, _idCliente)
        Catch ex As Exception
            ' A template that fails to load is treated as no template, with no message.
            Return False
        End Try
        ' Without a band the template has no place for the fault rows, so the tabular format is
        ' used.
        If plantilla Is Nothing OrElse Not plantilla.TieneBanda Then Return False

        Dim rutaOrigen As String = plantilla.ResolverRutaFisica(fn, _asunto, _authId, _idCliente)
        If String.IsNullOrWhiteSpace(rutaOrigen) OrElse Not File.Exists(rutaOrigen) Then
            aviso = "El punch list sale con el formato interno: la plantilla '" & plantilla.Cod &
                    "' no tiene fichero subido todavía."
            Return False
        End If

        Try
            ' The uploaded file is only copied, never written to. Any earlier output at rutaXlsx
            ' is overwritten and the data goes into the copy.
            File.Copy(rutaOrigen, rutaXlsx, True)
            Dim res = DocumentoPlantillaBanda.Generar(plantilla, rutaXlsx,
                          ContextoCabecera(fn, idCircuito, tp), FilasBanda(datos))
            ' Only a non-empty message replaces aviso.
            If res.Aviso <> "" Then aviso = res.Aviso
            Return True
        Catch ex As Exception
            aviso = "No se ha podido rellenar el formulario del cliente (" & ex.Message &
                    "). Se emite con el formato interno."
            ' The half-filled copy is removed so the fallback starts from no leftover file. Errors
            ' while deleting are ignored.
            Try
                If File.Exists(rutaXlsx) Then File.Delete(rutaXlsx)
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>Valores del bloque-cabecera del formulario (fuera de la banda de faltas):
    ''' qué documento es, de qué sistema y para qué contrato. Si un dato no existe, va
    ''' vacío en el formulario.
    ''' </summary>
    Private Function ContextoCabecera(fn As Funciones, idCircuito As Integer, tp As String) As Dictionary(Of String, Object)
        ' Keys are case-insensitive. SISTEMA and COD_CONTRATO start empty so they exist even if
        ' their queries fail or return nothing.
        Dim ctx As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"TP", If(idCircuito > 0, tp, "")},
            {"F_EMISION", Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)},
            {"SISTEMA", ""},
            {"COD_CONTRATO", ""}
        }
        ' Nº de contrato del cliente para el asunto.
        Try
            ' LIMIT 1 takes one non-deleted contract of the asunto. Any error leaves "".
            Dim cc As String = fn.Consulta_string(
                "SELECT IFNULL(NULLIF(TRIM(c.cod_contrato),''),'') AS cod " &
                "FROM DodoM_contrato_cliente c WHERE c.f_eliminar IS NULL AND c.id_asunto = " & _asunto.ToString(CultureInfo.InvariantCulture) & " LIMIT 1", "cod")
            ctx("COD_CONTRATO") = (If(cc, "")).Trim()
        Catch
        End Try
        ' Only a circuit has a system. In asunto scope SISTEMA stays empty.
        If idCircuito > 0 Then
            ' Sistema del test pack, compuesto con su código de subsistema.
            Try
                ' Without a subsystem code the system code is used. If the system already ends in
                ' "-" plus the subsystem, it is kept as is. Otherwise they are joined: "S10" and
                ' "02" give "S10-02", and "S10-02" and "02" stay "S10-02". A missing subsystem or
                ' system row gives "".
                Dim sis As String = fn.Consulta_string(
                    "SELECT IFNULL(CASE " &
                    "  WHEN b.cod_circ_subsistema IS NULL OR TRIM(b.cod_circ_subsistema) = '' " &
                    "    THEN s.cod_circ_sistema " &
                    "  WHEN s.cod_circ_sistema LIKE CONCAT('%-', b.cod_circ_subsistema) " &
                    "    THEN s.cod_circ_sistema " &
                    "  ELSE CONCAT(s.cod_circ_sistema, '-', b.cod_circ_subsistema) END, '') AS sis " &
                    "FROM gstpr_wm_circuitos c " &
                    "LEFT JOIN DodoM_circuitos_subsistemas b " &
                    "       ON b.id_circ_subsistema = c.id_circ_subsistema AND b.f_eliminar IS NULL " &
                    "LEFT JOIN DodoM_circuitos_sistemas s " &
                    "       ON s.id_circ_sistema = b.id_circ_sistema AND s.f_eliminar IS NULL " &
                    "WHERE c.id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture), "sis")
                ctx("SISTEMA") = (If(sis, "")).Trim()
            Catch ex As Exception
            End Try
        End If
        Return ctx
    End Function

    ''' <summary>Filas del bloque-listado para la plantilla de cliente: una por falta,
    ''' con las claves de rol de la plantilla.</summary>
    Private Shared Function FilasBanda(datos As DataTable) As List(Of IDictionary(Of String, Object))
        Dim filas As New List(Of IDictionary(Of String, Object))
        If datos Is Nothing Then Return filas
        ' FALTA_NUM is the 1-based position in LeerFaltas order, not a stored id.
        Dim i As Integer = 0
        For Each r As DataRow In datos.Rows
            i += 1
            Dim f As IDictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"FALTA_NUM", i},
                {"FALTA_UNIDAD", Col(r, "unidad")},
                {"FALTA_TP", Col(r, "circuito")},
                {"FALTA_REFERENCIA", Col(r, "referencia")},
                {"FALTA_CATEGORIA", Col(r, "tipo")},
                {"FALTA_DISCIPLINA", Col(r, "disciplina_num")},
                {"FALTA_ORIGINADOR", Col(r, "abierta_por")},
                {"FALTA_EMPRESA", Col(r, "empresa")},
                {"FALTA_F_APERTURA", Col(r, "f_falta")},
                {"FALTA_F_PREVISTA", Col(r, "f_prevista")},
                {"FALTA_F_CIERRE", Col(r, "f_cierre")},
                {"FALTA_F_VERIFICADA", Col(r, "ok_calidad")},
                {"FALTA_COMENTARIOS", Col(r, "comentarios")},
                {"FALTA_ESTADO", Col(r, "estado")}}
            ' The English description is preferred. The query turns a NULL descripcion_en into '',
            ' so "" here falls back to descripcion.
            Dim d As String = Col(r, "descripcion_en")
            f("FALTA_DESCRIPCION") = If(d <> "", d, Col(r, "descripcion"))
            filas.Add(f)
        Next
        Return filas
    End Function

    ''' <summary>Valor de una columna de la fila como texto ("" si no está o es NULL).</summary>
    Private Shared Function Col(r As DataRow, nombre As String) As String
        ' A missing column and a NULL both give "". A role key whose column the query lacks gets
        ' an empty cell instead of an exception.
        If r Is Nothing OrElse Not r.Table.Columns.Contains(nombre) OrElse IsDBNull(r(nombre)) Then Return ""
        Return Convert.ToString(r(nombre)).Trim()
    End Function

    ' ------------------------------------------------------------------------------
    ' LECTURA
    ' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Una fila por falta, del circuito o de todo el asunto. Solo las del cliente
    ''' salvo que se pidan todas.
    ''' </summary>
    Private Function LeerFaltas(fn As Funciones, idCircuito As Integer, soloCliente As Boolean) As DataTable
        ' A circuit filters on the fault's id_circuito. Asunto scope filters on the circuit's
        ' id_asunto.
        Dim filtroAlcance As String = If(idCircuito > 0, "AND f.id_circuito = " & idCircuito.ToString(CultureInfo.InvariantCulture),
                                         "AND c.id_asunto = " & _asunto.ToString(CultureInfo.InvariantCulture))
        ' "Client" faults are those with origen 'CLIENTE', plus those created from a predefined
        ' fault.
        Dim filtroCli As String = If(soloCliente, " AND (f.origen = 'CLIENTE' OR f.id_falta_predeterminada IS NOT NULL)", "")
        ' The INNER JOIN drops faults of deleted circuits. Dates come back as dd/mm/yyyy text.
        ' estado is OPEN while f_cierre is NULL, and empresa is one of two fixed names chosen by
        ' origen. Rows sort by circuit nomenclatura, then faults without a predefined fault first,
        ' because IS NULL gives 1 and DESC puts it first. Then they sort by f_falta, with
        ' id_circ_faltas breaking ties.
        Return fn.Consulta_datatable(
            "SELECT " & CircuitoReferencia.SqlReferenciaInterna("c") & " AS circuito,
                    IF(f.id_union IS NULL, '',
                       CONCAT(IFNULL(iu.cod_isometrico,''), ' · ', IFNULL(u.cod_union,''))) AS union_ref,
                    IFNULL(CONCAT(CONVERT(i.cod_isometrico USING latin1),
                                  IF(IFNULL(TRIM(f.hoja),'') = '', '',
                                     CONCAT(' - H', TRIM(f.hoja)))), '') AS referencia,
                    IFNULL(CONVERT(un.cod_unidad USING latin1), '') AS unidad,
                    f.tipo_falta AS tipo,
                    f.origen,
                    IF(f.origen = 'CLIENTE', 'MELMEBEX', 'SELRIRA') AS empresa,
                    IFNULL(TRIM(d.cod_cliente), '') AS disciplina,
                    IFNULL(d.num_orden_cliente, '') AS disciplina_num,
                    f.descripcion,
                    IFNULL(f.descripcion_en, '') AS descripcion_en,
                    IFNULL(f.comentarios, '') AS comentarios,
                    IFNULL(f.documento, '') AS documento,
                    IF(f.id_falta_predeterminada IS NULL, 0, 1) AS es_generica,
                    " & CircuitoReferencia.SqlExprAbiertaPorFalta("f", "cc", "e1") & " AS abierta_por,
                    DATE_FORMAT(f.f_falta, '%d/%m/%Y') AS f_falta,
                    DATE_FORMAT(f.f_prevista, '%d/%m/%Y') AS f_prevista,
                    CONCAT(IFNULL(e2.apellidos,''), IF(IFNULL(e2.nombre,'')='','', CONCAT(', ', e2.nombre))) AS resp_cierre,
                    DATE_FORMAT(f.f_cierre, '%d/%m/%Y') AS f_cierre,
                    DATE_FORMAT(f.ok_calidad, '%d/%m/%Y') AS ok_calidad,
                    IF(f.f_cierre IS NULL, 'OPEN', 'CLOSED') AS estado
             FROM DodoM_circuitos_faltas AS f
             INNER JOIN gstpr_wm_circuitos AS c ON c.id_circuito = f.id_circuito AND c.f_eliminar IS NULL
             " & CircuitoReferencia.SqlLeftJoinContratoClienteAsunto("c", "cc") & "
             LEFT JOIN gstpr_wm_uniones AS u ON u.id_union = f.id_union AND u.f_eliminar IS NULL
             LEFT JOIN gstpr_wm_isometricos AS iu ON iu.id_isometrico = u.id_isometrico AND iu.f_eliminar IS NULL
             LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = f.id_isometrico AND i.f_eliminar IS NULL
             LEFT JOIN DodoM_circuitos_faltas_unidad AS un ON un.id_unidad = f.id_unidad AND un.f_eliminar IS NULL
             LEFT JOIN DodoM_circuitos_faltas_disciplina AS d ON d.id_disciplica_faltas = f.id_disciplica_faltas
             LEFT JOIN empleados AS e1 ON e1.cod_empleado = f.abierta_por
             LEFT JOIN empleados AS e2 ON e2.cod_empleado = f.resp_cierre
             WHERE f.f_eliminar IS NULL " & filtroAlcance & filtroCli & "
             ORDER BY c.nomenclatura, f.id_falta_predeterminada IS NULL DESC,
                      f.f_falta, f.id_circ_faltas")
    End Function

    ' ------------------------------------------------------------------------------
    ' AUXILIARES
    ' ------------------------------------------------------------------------------
    Private Shared Function LimpiarNombre(texto As String) As String
        Dim s As String = If(texto, "").Trim()
        ' Each character that Windows rejects in a file name becomes "_", so "TP/01" becomes
        ' "TP_01".
        For Each c As Char In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

End Class
