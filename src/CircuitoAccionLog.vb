' Writes and reads an activity log of circuit actions for one project. Registrar builds a single
' multi-row INSERT with one row per distinct positive circuit id, after one lookup query fetches
' each circuit's readable code, and it swallows any error. Cargar builds one read query that
' merges, with UNION ALL, the module's own log rows and events taken from the creation and
' deletion columns of several source tables, all shaped as the same six columns. It then adds
' circuit and employee names, sorts newest first and caps the row count. EtiquetaAccion turns the
' action codes produced by either path into display labels.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Bitácora de acciones sobre circuitos del proyecto activo (tabla DodoM_circuito_accion).
''' Cada registro es un evento puntual; la vista "Log de acciones" los presenta cronológicamente
''' inverso, incluidas las bajas registradas en las tablas de origen.
''' </summary>
Public Module CircuitoAccionLog

    ''' <summary>
    ''' Action codes stored in tipo_accion. The read blocks write the same codes as SQL literals,
    ''' and EtiquetaAccion matches against them, so changing a value here means changing those
    ''' literals too.
    ''' </summary>
    Public Const AccionAlta As String = "CIRCUITO_ALTA"
    Public Const AccionBaja As String = "CIRCUITO_BAJA"
    Public Const AccionFichaPrueba As String = "FICHA_PRUEBA"
    Public Const AccionFecha As String = "FECHA_ETAPA"
    Public Const AccionFechaBaja As String = "FECHA_ETAPA_BAJA"
    Public Const AccionEntrega As String = "ENTREGA_AVANCE"
    Public Const AccionIsoAsignado As String = "ISO_ASIGNADO"
    Public Const AccionIsoQuitado As String = "ISO_QUITADO"
    Public Const AccionNota As String = "NOTA"
    Public Const AccionAlias As String = "CIRCUITO_ALIAS"

    ''' <summary>
    ''' Applied as the LIMIT of the whole merged read query, not per source.
    ''' </summary>
    Private Const MaxFilasLog As Integer = 400
    ''' <summary>
    ''' Detail text longer than this is cut by Cadena before insertion.
    ''' </summary>
    Private Const MaxDetalle As Integer = 500

    ''' <summary>
    ''' Graba una o varias acciones (una fila por circuito). Tolerante a errores para no
    ''' interrumpir la operación que lo llama.
    ''' </summary>
    Public Sub Registrar(funciones As Funciones, authId As String, idAsunto As Integer,
                         idsCircuito As IEnumerable(Of Integer), tipoAccion As String, familia As String,
                         tablaAfectada As String, detalle As String)
        Try
            If funciones Is Nothing Then Return
            ' A null sequence counts as empty, ids of zero or less are dropped and duplicates are
            ' removed, so {5, 5, 0, 7} yields rows for 5 and 7 only.
            Dim ids = (If(idsCircuito, Enumerable.Empty(Of Integer)())).
                Where(Function(i) i > 0).Distinct().ToList()
            ' When no valid id remains, no query is issued at all.
            If ids.Count = 0 Then Return
            Dim codEmpleado As Integer
            ' The employee code must parse as a positive integer; a null, blank or non-numeric
            ' authId silently skips logging.
            If Not Integer.TryParse(If(authId, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, codEmpleado) OrElse
               codEmpleado <= 0 Then Return
            ' Only multi-circuit batches store the id list, and every row of the batch gets it,
            ' e.g. "5,7". A single-circuit call passes an empty string, which Cadena stores as
            ' NULL.
            Dim idsAfectados As String = If(ids.Count > 1, String.Join(",", ids), "")
            Dim consulta As New StringBuilder()
            consulta.Append("INSERT INTO DodoM_circuito_accion ")
            consulta.Append("(id_asunto, id_circuito, cod_circuito, tipo_accion, familia, tabla_afectada, detalle, ids_afectados, e_crear, f_crear) VALUES ")
            ' Codigo legible del circuito para no depender del id
            ' en la vista del log; se consulta una unica vez por lote.
            Dim codigos = CodigosCircuito(funciones, ids)
            ' Lets the loop put a comma between value tuples but not before the first one.
            Dim primera = True
            For Each idc In ids
                If Not primera Then consulta.Append(", ")
                primera = False
                ' Values must follow the column order appended above. A circuit missing from the
                ' lookup gets an empty code and is stored as NULL.
                consulta.Append("(").Append(idAsunto.ToString(CultureInfo.InvariantCulture)).Append(", ").
                    Append(idc.ToString(CultureInfo.InvariantCulture)).Append(", ").
                    Append(Cadena(Valor(codigos, idc), 120)).Append(", ").
                    Append(Cadena(tipoAccion, 40)).Append(", ").
                    Append(Cadena(familia, 20)).Append(", ").
                    Append(Cadena(tablaAfectada, 80)).Append(", ").
                    Append(Cadena(detalle, MaxDetalle)).Append(", ").
                    Append(Cadena(idsAfectados, 60000)).Append(", ").
                    Append(codEmpleado.ToString(CultureInfo.InvariantCulture)).Append(", Now())")
            Next
            ' The whole batch goes out as one statement. Any exception from it, or from the
            ' earlier lookup, ends in the empty Catch below.
            funciones.ejecutar_update(consulta.ToString())
        Catch
            ' El log no debe romper la operación que lo invoca
        End Try
    End Sub

    ''' <summary>Mapa idCircuito: codigo para desnormalizar en el INSERT.</summary>
    Private Function CodigosCircuito(funciones As Funciones, ids As List(Of Integer)) As Dictionary(Of Integer, String)
        Dim mapa As New Dictionary(Of Integer, String)()
        ' The IN list is built from integers only. Null codes come back as empty strings.
        Dim dt As DataTable = funciones.Consulta_datatable_sin_aviso(
            "SELECT id_circuito, IFNULL(cod_circuito, '') AS cod FROM gstpr_wm_circuitos WHERE id_circuito IN (" &
            String.Join(",", ids) & ")", 30)
        ' A null result gives an empty map, so the insert still runs with NULL codes.
        If dt Is Nothing Then Return mapa
        For Each r As DataRow In dt.Rows
            ' Assigning through the indexer means a repeated id keeps the last code instead of
            ' throwing.
            mapa(Convert.ToInt32(r("id_circuito"), CultureInfo.InvariantCulture)) =
                Convert.ToString(r("cod"), CultureInfo.InvariantCulture)
        Next
        Return mapa
    End Function

    Private Function Valor(mapa As Dictionary(Of Integer, String), id As Integer) As String
        Dim v As String = Nothing
        ' Ids absent from the map yield "", which Cadena then writes as NULL.
        If mapa.TryGetValue(id, v) Then Return v
        Return ""
    End Function

    ''' <summary>
    ''' Carga todas las acciones (propias y registradas en las tablas de origen) de los circuitos
    ''' indicados o, si la lista viene vacía, de todo el proyecto activo. Incluye las bajas
    ''' (f_eliminar). Cronológicamente inverso; máximo 400 filas.
    ''' </summary>
    Public Function Cargar(funciones As Funciones, idAsunto As Integer,
                           idsCircuito As IEnumerable(Of Integer)) As DataTable
        ' Uses the same normalisation as Registrar. An empty result removes the circuit filter and
        ' loads the whole project.
        Dim ids = (If(idsCircuito, Enumerable.Empty(Of Integer)())).
            Where(Function(i) i > 0).Distinct().ToList()
        ' There is no Try here, so query exceptions reach the caller.
        Return funciones.Consulta_datatable_sin_aviso(Sql(idAsunto, ids), 60)
    End Function

    '- Fuentes del log: acciones propias + la bitacora que dejan las tablas de origen.
    Private Function Sql(idAsunto As Integer, ids As List(Of Integer)) As String
        Dim a As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' An empty list makes every Filtro call return nothing, so no circuit restriction is
        ' applied.
        Dim lista As String = If(ids.Count > 0, String.Join(",", ids), "")
        ' Every block must produce the same six columns in the same order. UNION ALL takes the
        ' column names from the first block, so f_accion, emp, accion, detalle, origen and
        ' id_circuito come from BloqueAcciones.
        Dim bloques As New List(Of String) From {
            BloqueAcciones(a, lista),
            BloqueAltaCircuito(a, lista),
            BloqueBajaCircuito(a, lista),
            BloqueFechas(a, lista),
            BloqueFicha(a, lista),
            BloqueEntrega(a, lista),
            BloqueFaltas(a, lista),
            BloqueDdcc(a, lista),
            BloqueRevisiones(a, lista),
            BloqueDosier(a, lista)}
        ' The employee column shows the full name when it exists and is not blank, and otherwise
        ' the raw code in x.emp. Rows with no date are dropped, and the limit applies after all
        ' sources are merged, so one busy source can push older rows of the others out.
        Return "SELECT x.f_accion, IFNULL(NULLIF(TRIM(" & Txt("em.nombre_completo") & "), ''), x.emp) AS empleado, " &
               "x.accion, x.detalle, x.origen, x.id_circuito, " &
               "IFNULL(" & Txt(CircuitoReferencia.SqlReferenciaInterna("c")) & ", '') AS cod_circuito " &
               "FROM (" & String.Join(" UNION ALL ", bloques) & ") x " &
               "LEFT JOIN gstpr_wm_circuitos c ON c.id_circuito = x.id_circuito " &
               "LEFT JOIN empleados em ON em.cod_empleado = CAST(NULLIF(x.emp, '') AS UNSIGNED) " &
               "WHERE x.f_accion IS NOT NULL ORDER BY x.f_accion DESC LIMIT " & MaxFilasLog.ToString(CultureInfo.InvariantCulture)
    End Function

    '- Las etiquetas se convierten a latin1 en el SELECT.
    Private Function Txt(expr As String) As String
        ' Applied to every text column of the blocks and of the outer select, so all merged text
        ' columns share one character set.
        Return "CONVERT(" & expr & " USING latin1)"
    End Function

    ''' <summary>
    ''' Returns only an extra AND condition, which is why blocks with no other condition write WHERE
    ''' 1 = 1. For example, lista "5,7" gives " AND fd.id_circuito IN (5,7)".
    ''' </summary>
    Private Function Filtro(colIdCircuito As String, lista As String) As String
        Return If(lista = "", "", " AND " & colIdCircuito & " IN (" & lista & ")")
    End Function

    '- Limita las filas a los circuitos del proyecto indicado.
    Private Function DelAsunto(alias_ As String, a As String) As String
        ' The later blocks filter by project through this join to their circuit rather than
        ' through a column of their own.
        Return " INNER JOIN gstpr_wm_circuitos cx ON cx.id_circuito = " & alias_ & ".id_circuito AND cx.id_asunto = " & a
    End Function

    ''' <summary>
    ''' Reads the module's own rows, skipping those with f_eliminar set. The stored tabla_afectada
    ''' is shown as the origin.
    ''' </summary>
    Private Function BloqueAcciones(a As String, lista As String) As String
        Return "SELECT ac.f_crear AS f_accion, " & Txt("CAST(ac.e_crear AS CHAR)") & " AS emp, " &
               Txt("ac.tipo_accion") & " AS accion, " & Txt("IFNULL(ac.detalle, '')") & " AS detalle, " &
               Txt("IFNULL(ac.tabla_afectada, '')") & " AS origen, ac.id_circuito " &
               "FROM DodoM_circuito_accion ac WHERE ac.f_eliminar IS NULL AND ac.id_asunto = " & a &
               Filtro("ac.id_circuito", lista)
    End Function

    Private Function BloqueAltaCircuito(a As String, lista As String) As String
        ' Creation events come from the circuit's own columns, so they appear even if Registrar
        ' never logged an alta. Circuits without f_crear are skipped.
        Return "SELECT c.f_crear, " & Txt("CAST(c.e_crear AS CHAR)") & ", " & Txt("'CIRCUITO_ALTA'") & ", " &
               Txt("CONCAT('Alta de ', IFNULL(" & CircuitoReferencia.SqlReferenciaInterna("c") & ", ''))") & ", " &
               Txt("'gstpr_wm_circuitos'") & ", c.id_circuito " &
               "FROM gstpr_wm_circuitos c WHERE c.id_asunto = " & a & " AND c.f_crear IS NOT NULL" &
               Filtro("c.id_circuito", lista)
    End Function

    Private Function BloqueBajaCircuito(a As String, lista As String) As String
        ' A circuit with both dates yields two rows, one alta and one baja.
        Return "SELECT c.f_eliminar, " & Txt("CAST(c.e_eliminar AS CHAR)") & ", " & Txt("'CIRCUITO_BAJA'") & ", " &
               Txt("CONCAT('Baja de ', IFNULL(" & CircuitoReferencia.SqlReferenciaInterna("c") & ", ''))") & ", " &
               Txt("'gstpr_wm_circuitos'") & ", c.id_circuito " &
               "FROM gstpr_wm_circuitos c WHERE c.id_asunto = " & a & " AND c.f_eliminar IS NOT NULL" &
               Filtro("c.id_circuito", lista)
    End Function

    '- Cuando una fila de fechas se borra muestra "FECHA_ETAPA_BAJA" con el mismo detalle
    Private Function BloqueFechas(a As String, lista As String) As String
        ' A live row reports its creation date and user, while a deleted one reports only the
        ' deletion, so its earlier creation no longer shows. A missing stage code appears as "?",
        ' as in "?: 01-02-2023".
        Return "SELECT IF(fd.f_eliminar IS NULL, fd.f_crear, fd.f_eliminar), " &
               Txt("CAST(IF(fd.f_eliminar IS NULL, fd.e_crear, fd.e_eliminar) AS CHAR)") & ", " &
               Txt("IF(fd.f_eliminar IS NULL, 'FECHA_ETAPA', 'FECHA_ETAPA_BAJA')") & ", " &
               Txt("CONCAT(IFNULL(cf.cod_circ_fechas, '?'), ': ', IFNULL(DATE_FORMAT(fd.f_etapa, '%d-%m-%Y'), ''))") & ", " &
               Txt("'DodoM_circuitos_fechas_datos'") & ", fd.id_circuito " &
               "FROM DodoM_circuitos_fechas_datos fd " &
               "LEFT JOIN DodoM_circuitos_fechas cf ON cf.id_circ_fechas = fd.id_circ_fechas" & DelAsunto("fd", a) &
               " WHERE 1 = 1" & Filtro("fd.id_circuito", lista)
    End Function

    '- De la ficha de prueba interesa: tipo de prueba, presion y fluido
    Private Function BloqueFicha(a As String, lista As String) As String
        ' Each part is dropped when its value is missing: CONCAT leaves only the prefix, NULLIF
        ' turns that into NULL, and CONCAT_WS skips NULLs. For example, abbreviation H, pressure
        ' 10 and no fluid give "Prueba H · Presion 10".
        Return "SELECT p.f_crear, " & Txt("CAST(p.e_crear AS CHAR)") & ", " & Txt("'FICHA_PRUEBA'") & ", " &
               Txt("CONCAT_WS(' · ', NULLIF(CONCAT('Prueba ', IFNULL(t.abreviatura, '')), 'Prueba '), " &
                   "NULLIF(CONCAT('Presion ', IFNULL(p.presion_prueba, '')), 'Presion '), " &
                   "NULLIF(CONCAT('Fluido ', IFNULL(fl.cod_tipo_fluido_prueba_circuito, '')), 'Fluido '))") & ", " &
               Txt("'DodoM_circuitos_datos_pruebas'") & ", p.id_circuito " &
               "FROM DodoM_circuitos_datos_pruebas p " &
               "LEFT JOIN gstpr_wm_circuitos_tipo_pruebas t ON t.id_prueba = p.id_prueba " &
               "LEFT JOIN DodoM_circuitos_tipo_fluido_prueba_circuito fl ON fl.id_tipo_fluido_prueba_circuito = p.id_tipo_fluido_prueba_circuito" &
               DelAsunto("p", a) & " WHERE 1 = 1" & Filtro("p.id_circuito", lista)
    End Function

    Private Function BloqueEntrega(a As String, lista As String) As String
        ' Missing progress values print as 0, e.g. "Pintura 50% · traceado 0% · aislamiento 0%".
        Return "SELECT e.f_crear, " & Txt("CAST(e.e_crear AS CHAR)") & ", " & Txt("'ENTREGA_AVANCE'") & ", " &
               Txt("CONCAT('Pintura ', IFNULL(e.avance_pintura, 0), '% · traceado ', IFNULL(e.avance_traceado, 0), " &
                   "'% · aislamiento ', IFNULL(e.avance_aislamiento, 0), '%')") & ", " &
               Txt("'DodoM_circuitos_entrega_cliente'") & ", e.id_circuito " &
               "FROM DodoM_circuitos_entrega_cliente e" & DelAsunto("e", a) &
               " WHERE 1 = 1" & Filtro("e.id_circuito", lista)
    End Function

    '- Altas y bajas de fila en la tabla de faltas
    Private Function BloqueFaltas(a As String, lista As String) As String
        ' Uses the same creation-or-deletion choice as BloqueFechas. The description is cut to 120
        ' characters.
        Return "SELECT IF(f.f_eliminar IS NULL, f.f_crear, f.f_eliminar), " &
               Txt("CAST(IF(f.f_eliminar IS NULL, f.e_crear, f.e_eliminar) AS CHAR)") & ", " &
               Txt("IF(f.f_eliminar IS NULL, 'FALTA', 'FALTA_BAJA')") & ", " &
               Txt("CONCAT('Tipo ', IFNULL(f.tipo_falta, ''), ' (', IFNULL(f.origen, ''), '): ', " &
                   "LEFT(IFNULL(f.descripcion, ''), 120))") & ", " &
               Txt("'DodoM_circuitos_faltas'") & ", f.id_circuito " &
               "FROM DodoM_circuitos_faltas f" & DelAsunto("f", a) & " WHERE 1 = 1" & Filtro("f.id_circuito", lista)
    End Function

    Private Function BloqueDdcc(a As String, lista As String) As String
        ' Follows the same pattern, giving DDCC or DDCC_BAJA according to f_eliminar.
        Return "SELECT IF(d.f_eliminar IS NULL, d.f_crear, d.f_eliminar), " &
               Txt("CAST(IF(d.f_eliminar IS NULL, d.e_crear, d.e_eliminar) AS CHAR)") & ", " &
               Txt("IF(d.f_eliminar IS NULL, 'DDCC', 'DDCC_BAJA')") & ", " &
               Txt("CONCAT('Disco ', IFNULL(d.cod_circ_ddcc, ''))") & ", " &
               Txt("'DodoM_circuitos_ddcc'") & ", d.id_circuito " &
               "FROM DodoM_circuitos_ddcc d" & DelAsunto("d", a) & " WHERE 1 = 1" & Filtro("d.id_circuito", lista)
    End Function

    Private Function BloqueRevisiones(a As String, lista As String) As String
        ' Only the creation date is read, so each revision row appears once as a creation event.
        Return "SELECT r.f_crear, " & Txt("CAST(r.e_crear AS CHAR)") & ", " & Txt("'REVISION'") & ", " &
               Txt("CONCAT('Revision ', IFNULL(r.ordinal, ''), ': ', IFNULL(r.motivo, ''))") & ", " &
               Txt("'DodoM_circuitos_revisiones'") & ", r.id_circuito " &
               "FROM DodoM_circuitos_revisiones r" & DelAsunto("r", a) &
               " WHERE 1 = 1" & Filtro("r.id_circuito", lista)
    End Function

    Private Function BloqueDosier(a As String, lista As String) As String
        ' Likewise reads only creation data, giving one event per generated dosier row.
        Return "SELECT g.f_crear, " & Txt("CAST(g.e_crear AS CHAR)") & ", " & Txt("'DOSIER'") & ", " &
               Txt("CONCAT('Dosier ', IFNULL(g.cod_circ_dosier, ''))") & ", " &
               Txt("'DodoM_circuitos_dossier_generado'") & ", g.id_circuito " &
               "FROM DodoM_circuitos_dossier_generado g" & DelAsunto("g", a) &
               " WHERE 1 = 1" & Filtro("g.id_circuito", lista)
    End Function

    ''' <summary>Etiqueta legible del tipo de accion para la vista.</summary>
    Public Function EtiquetaAccion(accion As String) As String
        ' Input is upper-cased before matching. Codes produced only by the read blocks (FALTA,
        ' DDCC, REVISION, DOSIER) have no constants and are matched as literals.
        Select Case (If(accion, "")).ToUpperInvariant()
            Case AccionAlta : Return "Alta"
            Case AccionBaja : Return "Baja"
            Case AccionFichaPrueba : Return "Ficha de prueba"
            Case AccionFecha : Return "Fecha"
            Case AccionFechaBaja : Return "Fecha borrada"
            Case AccionEntrega : Return "Avance entrega"
            Case AccionIsoAsignado : Return "Isometrico asignado"
            Case AccionIsoQuitado : Return "Isometrico quitado"
            Case AccionNota : Return "Nota"
            Case AccionAlias : Return "Nombre Solvirel"
            Case "FALTA" : Return "Falta"
            Case "FALTA_BAJA" : Return "Falta borrada"
            Case "DDCC" : Return "Disco ciego"
            Case "DDCC_BAJA" : Return "Disco ciego borrado"
            Case "REVISION" : Return "Revision"
            Case "DOSIER" : Return "Dosier"
        End Select
        ' Unknown codes are returned unchanged in their original case, and null becomes "".
        Return If(accion, "")
    End Function

    ' - Construye un literal de cadena SQL escapado, truncado a maxLen, o NULL si vacío.
    Private Function Cadena(v As String, maxLen As Integer) As String
        ' Null and empty strings both become SQL NULL, never a quoted empty literal.
        If String.IsNullOrEmpty(v) Then Return "NULL"
        Dim s As String = v
        ' Truncation comes before escaping, so the literal text can be longer than maxLen. For
        ' example, 500 quotes become 1000 characters inside the literal but are still stored as
        ' 500.
        If s.Length > maxLen Then s = s.Substring(0, maxLen)
        Return "'" & Esc(s) & "'"
    End Function

    Private Function Esc(v As String) As String
        If v Is Nothing Then Return ""
        ' Backslashes and single quotes are doubled, matching MySQL string literals, where
        ' backslash acts as an escape character.
        Return v.Replace("\", "\\").Replace("'", "''")
    End Function

End Module
