' Builds MySQL SELECT text for a single union: production data with employee names and shift
' labels, radiographic technique, operational notes, and a comparison between the union's stored
' characteristics and the newest rows imported from WDUMP and FJDUMP CSV files. Small helpers wrap
' every text expression and literal in CONVERT(... USING latin1) and chain IFNULL/NULLIF, so blank
' and NULL values fall through to the next candidate and end as ''. SqlContrasteWdump runs first
' through ResolverSufijoWdump, the IdFichero* lookups and the information_schema checks, which
' query through Funciones. It then assembles the query only from tables and columns that were
' found. The Sql* builders do not run anything themselves.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Consultas SQL por id_union: producción, técnica RX, notas y contraste con WDUMP/FJDUMP.</summary>
Public Module PorcentajeEndConfigUnionesConsultasUnion

    ''' <summary>
    ''' Empty latin1 literal. It stands in for every CSV column that was not found, and the code
    ''' also compares strings against it to tell whether a column was found.
    ''' </summary>
    Private Const SqlVacio As String = "CONVERT('' USING latin1)"

    ''' <summary>
    ''' Nothing becomes the empty literal, and quotes are doubled so the text stays one SQL literal;
    ''' e.g. O'Neil gives CONVERT('O''Neil' USING latin1).
    ''' </summary>
    Private Function SqlLit(texto As String) As String
        Return "CONVERT('" & (If(texto, "")).Replace("'", "''") & "' USING latin1)"
    End Function

    ''' <summary>
    ''' Converting both columns and literals to latin1 gives IFNULL, NULLIF, CONCAT_WS and =
    ''' operands a single character set, instead of mixing the column's own charset with the
    ''' connection's.
    ''' </summary>
    Private Function SqlLat(expr As String) As String
        Return "CONVERT(" & expr & " USING latin1)"
    End Function

    ''' <summary>
    ''' Turns NULL into '' so the selected column is always text, never NULL.
    ''' </summary>
    Private Function SqlIfNullLat(expr As String) As String
        Return "IFNULL(" & SqlLat(expr) & ", CONVERT('' USING latin1))"
    End Function

    Private Function SqlTrimLat(expr As String) As String
        Return "TRIM(" & SqlLat(expr) & ")"
    End Function

    ''' <summary>
    ''' Uses nombre_completo when it is non-blank after trimming, otherwise "apellidos, nombre".
    ''' CONCAT_WS skips NULL arguments, so a blank part, made NULL by NULLIF, leaves no stray
    ''' separator: apellidos 'Ruiz' with a blank nombre gives 'Ruiz'. With no matching employee row,
    ''' every part is NULL and CONCAT_WS returns ''.
    ''' </summary>
    Private Function SqlNombreEmpleado(aliasEmp As String) As String
        Return "IFNULL(NULLIF(" & SqlTrimLat(aliasEmp & ".nombre_completo") & ", CONVERT('' USING latin1)), " &
               "CONCAT_WS(" & SqlLit(", ") & ", " &
               "NULLIF(" & SqlTrimLat(aliasEmp & ".apellidos") & ", CONVERT('' USING latin1)), " &
               "NULLIF(" & SqlTrimLat(aliasEmp & ".nombre") & ", CONVERT('' USING latin1))))"
    End Function

    ''' <summary>
    ''' Order of preference: cod_soldador_Portugal, then cod_soldador, then the raw production value
    ''' as text, then ''. With no employee row and p.soldador1 = 512, the result is '512'.
    ''' </summary>
    Private Function SqlCodSoldador(aliasEmp As String, exprFallback As String) As String
        Return "IFNULL(NULLIF(" & SqlTrimLat(aliasEmp & ".cod_soldador_Portugal") & ", CONVERT('' USING latin1)), " &
               "IFNULL(NULLIF(" & SqlTrimLat(aliasEmp & ".cod_soldador") & ", CONVERT('' USING latin1)), " &
               "IFNULL(" & SqlLat("CAST(" & exprFallback & " AS CHAR)") & ", CONVERT('' USING latin1))))"
    End Function

    ''' <summary>SQL pestaña Producción Unión (gstpr_wm_uniones + p + emp + wps_prod + b + tj + par de apriete).</summary>
    Public Function SqlProduccionUnion(idAsunto As Integer, idUnion As Integer) As String
        ' Invariant culture keeps the id a plain digit literal inside the SQL.
        Dim iu As String = idUnion.ToString(CultureInfo.InvariantCulture)
        Dim jPar As String = ""
        ' The extra join text is only built for a positive asunto. Otherwise nothing is inserted
        ' at the jPar position in the FROM clause.
        If idAsunto > 0 Then
            jPar = BridasParAprieteConsultas.SqlJoinParAprieteUnion(idAsunto)
        End If
        ' A turno_* label is '' when its date is missing, 'Noche' when its night flag is 1, and
        ' 'Día' otherwise. In MySQL, (x IS NULL) is 0 or 1, so the ascending ORDER BY puts rows
        ' that have production data first, then the latest fecha_soldado, then the latest
        ' fecha_apriete, then the highest production id. LIMIT 1 keeps only that single best
        ' production row.
        Return "SELECT
  " & SqlIfNullLat("tu.tipo_union") & " AS cod_tipo_union,
  IFNULL(tu.cuenta_soldadas, 0) AS cuenta_soldadas,
  IFNULL(tu.cuenta_roscadas, 0) AS cuenta_roscadas,
  IFNULL(tu.cuenta_soportes, 0) AS cuenta_soportes,
  IF(b.id_datos_caracteristicas_union_bridada IS NULL, 0, 1) AS es_bridada,
  IF(g.tipo_union IN (10,13,31), 1, 0) AS es_tu_bridada,
  p.id_datos_produccion_union,
  p.fecha_armado,
  p.fecha_punteado,
  p.fecha_soldado,
  p.tubero1,
  p.punteado1,
  p.soldador1,
  p.soldador2,
  p.wps,
  IFNULL(p.is_armado_noche, 0) AS is_armado_noche,
  IFNULL(p.is_punteado_noche, 0) AS is_punteado_noche,
  IFNULL(p.is_soldado_noche, 0) AS is_soldado_noche,
  CASE WHEN p.fecha_armado IS NULL THEN CONVERT('' USING latin1) WHEN IFNULL(p.is_armado_noche, 0) = 1 THEN " & SqlLit("Noche") & " ELSE " & SqlLit("Día") & " END AS turno_armado,
  CASE WHEN p.fecha_punteado IS NULL THEN CONVERT('' USING latin1) WHEN IFNULL(p.is_punteado_noche, 0) = 1 THEN " & SqlLit("Noche") & " ELSE " & SqlLit("Día") & " END AS turno_punteado,
  CASE WHEN p.fecha_soldado IS NULL THEN CONVERT('' USING latin1) WHEN IFNULL(p.is_soldado_noche, 0) = 1 THEN " & SqlLit("Noche") & " ELSE " & SqlLit("Día") & " END AS turno_soldado,
  " & SqlCodSoldador("emp_sold", "p.soldador1") & " AS soldador_cod,
  " & SqlNombreEmpleado("emp_sold") & " AS soldador_nombre,
  " & SqlCodSoldador("emp_tub", "p.tubero1") & " AS tubero_cod,
  " & SqlNombreEmpleado("emp_tub") & " AS tubero_nombre,
  " & SqlNombreEmpleado("emp_pun") & " AS punteador_nombre,
  IFNULL(" & SqlLat("wps_prod.procedimiento") & ", IFNULL(" & SqlLat("CAST(p.wps AS CHAR)") & ", CONVERT('' USING latin1))) AS wps_texto,
  p.fecha_embridado,
  p.fecha_apriete,
  p.montador1,
  p.montador2,
  p.mont_apriete1,
  p.mont_apriete2,
  " & SqlNombreEmpleado("emp_mont") & " AS montador_nombre,
  b.par_apriete,
  b.id_serie,
  " & SqlIfNullLat("tj.nombre_corto") & " AS tipo_junta,
  IFNULL(" & SqlLat("CAST(pa.par_100 AS CHAR)") & ", CONVERT('' USING latin1)) AS par_catalogo
FROM gstpr_wm_uniones u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_tipo_union tu
  ON tu.id_tipo_union = g.tipo_union
LEFT JOIN gstpr_wm_datos_produccion_union p
  ON p.id_union = u.id_union AND p.f_eliminar IS NULL
LEFT JOIN empleados emp_sold ON emp_sold.cod_empleado = p.soldador1
LEFT JOIN empleados emp_tub ON emp_tub.cod_empleado = p.tubero1
LEFT JOIN empleados emp_pun ON emp_pun.cod_empleado = p.punteado1
LEFT JOIN empleados emp_mont ON emp_mont.cod_empleado = p.montador1
LEFT JOIN gstpr_calidad_wps wps_prod
  ON wps_prod.id_wps = p.wps AND wps_prod.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales b
  ON b.id_union = u.id_union AND b.f_eliminar IS NULL
LEFT JOIN gstpr_wm_bridas_tipos_juntas tj
  ON tj.id_tipo_junta = b.id_tipo_junta
" & jPar & "
WHERE u.id_union = " & iu & "
  AND u.f_eliminar IS NULL
ORDER BY
  (p.id_datos_produccion_union IS NULL),
  (p.fecha_soldado IS NULL), p.fecha_soldado DESC,
  (p.fecha_apriete IS NULL), p.fecha_apriete DESC,
  p.id_datos_produccion_union DESC
LIMIT 1"
    End Function

    ''' <summary>Técnica de control radiológico por unión (DodoM_wm_union_tecnica_rx).</summary>
    Public Function SqlTecnicaRx(idUnion As Integer) As String
        ' Returns at most one row with the automatic, overridden and effective technique for the
        ' union.
        Return "SELECT tecnica_auto, tecnica_override, tecnica_efectiva
 FROM DodoM_wm_union_tecnica_rx
 WHERE id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & "
 LIMIT 1"
    End Function

    ''' <summary>Notas operativas del ámbito UNION.</summary>
    Public Function SqlNotasUnion(idAsunto As Integer, idUnion As Integer) As String
        ' Keeps non-deleted notes of this asunto and union whose ambito_tipo is UNION. (f_concluir
        ' IS NULL) DESC lists open notes before concluded ones, newest first within each group,
        ' capped at 20 rows.
        Return "SELECT id_end_nota_operativa, texto, prioridad, f_crear, f_concluir
 FROM DodoM_end_nota_operativa
 WHERE f_eliminar IS NULL
   AND id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & "
   AND " & SqlLat("ambito_tipo") & " = " & SqlLit("UNION") & "
   AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & "
 ORDER BY (f_concluir IS NULL) DESC, f_crear DESC
 LIMIT 20"
    End Function

    ''' <summary>
    ''' Sufijo de tabla WDUMP: slug del asunto (minúsculas, sin espacios ni caracteres raros).
    ''' Ej. "mis obras" -> "mis_obras".
    ''' </summary>
    Public Function ResolverSufijoWdump(funciones As Funciones, idAsunto As Integer) As String
        ' An empty suffix means "no import tables"; SqlContrasteWdump then returns an empty query.
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            Return ""
        End If
        Dim n As String = funciones.Consulta_string(
            "SELECT asunto FROM asuntos WHERE id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & " LIMIT 1",
            "asunto")
        If String.IsNullOrWhiteSpace(n) Then
            Return ""
        End If
        Dim t As String = n.Trim()
        ' Each run of characters outside ASCII letters and digits becomes one underscore,
        ' including accented letters and spaces. Example: " Obra Norte-2 " is trimmed to "Obra
        ' Norte-2", becomes "Obra_Norte_2", then "obra_norte_2". "(A)" becomes "_A_", then "A",
        ' then "a".
        t = Regex.Replace(t, "[^a-zA-Z0-9]+", "_")
        t = t.Trim("_"c)
        Return t.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Highest imported file id of type WDUMP for the asunto, or 0 when there is none.
    ''' </summary>
    Public Function IdFicheroWdumpUltimo(funciones As Funciones, idAsunto As Integer) As Long
        Return IdFicheroTipoImportUltimo(funciones, idAsunto, "WDUMP")
    End Function

    Public Function IdFicheroFjdumpUltimo(funciones As Funciones, idAsunto As Integer) As Long
        Return IdFicheroTipoImportUltimo(funciones, idAsunto, "FJDUMP")
    End Function

    Private Function IdFicheroTipoImportUltimo(funciones As Funciones, idAsunto As Integer, codTipo As String) As Long
        ' Returning 0 for invalid input matches the "no file" value that callers test with > 0.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(codTipo) Then
            Return 0
        End If
        ' Matches the type code after trimming and ignoring case, so " wdump " still finds WDUMP
        ' files. IFNULL turns "no files" into 0 instead of NULL.
        Dim sqlMaxId As String =
            "SELECT IFNULL(MAX(f.id_fichero_csv), 0) AS idf
 FROM dodoM_import_ficheros f
 INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero
 WHERE f.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & "
   AND UPPER(TRIM(" & SqlLat("tf.cod_tipo_fichero") & ")) = UPPER(" & SqlLit(codTipo.Trim()) & ")"
        Dim raw As String = funciones.Consulta_string(sqlMaxId, "idf")
        Dim n As Long
        ' The TryParse result is not checked. On Nothing or unparsable text, n keeps its default
        ' of 0, which again means "no file".
        Long.TryParse(If(raw, "0"), NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

    'con este WPS=N23A vemos como funcionan los trim 
    'y manipulacion de coallesce, con el orden de los campos del join para que coga los que no son cadena vacia
    Private Function SqlCoalesceTrimLat(exprPrimero As String, exprSegundo As String) As String
        ' Returns the first of the two expressions that is non-blank after trimming, otherwise ''.
        ' For example, first '  ' and second 'N23A' yields 'N23A'.
        Return "IFNULL(NULLIF(" & SqlTrimLat(exprPrimero) & ", CONVERT('' USING latin1)), " &
               "IFNULL(NULLIF(" & SqlTrimLat(exprSegundo) & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
    End Function

    ''' <summary>
    ''' Subconsulta: última fila de un csv cargado para una unión en su asunto.
    ''' Criterio: mayor id_desglose_csv del fichero elegido (rama WDUMP o FJDUMP).
    ''' </summary>
    Private Function SqlSubqueryUltimaFilaImport(tablaIds As String, tablaCsv As String,
                                                 idUnion As String, idFichero As String) As String
        ' A disabled branch, meaning a blank table name or file id "0", returns a derived table
        ' with no rows but a column named id_desglose_csv. The outer query references only that
        ' column when the branch is off, and the LEFT JOIN still keeps the union row, with w or fj
        ' all NULL.
        If String.IsNullOrWhiteSpace(tablaIds) OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse
           idFichero = "0" OrElse String.IsNullOrWhiteSpace(idFichero) Then
            Return "(SELECT NULL AS id_desglose_csv WHERE 1=0)"
        End If
        ' Returns the newest CSV row (highest id_desglose_csv) of the chosen file that the ids
        ' table links to this union. LIMIT 1 means the join can add at most one row.
        Return "(SELECT c.* FROM `" & tablaIds & "` d INNER JOIN `" & tablaCsv & "` c ON c.id_desglose_csv = d.id_desglose_csv WHERE d.id_union = " & idUnion & "   AND c.id_fichero = " & idFichero & " ORDER BY c.id_desglose_csv DESC LIMIT 1)"
    End Function

    ''' <summary>
    ''' Datos base de DodoM vs contraste WDUMP y FJDUMP para una unión: última fila de cada CSV en su asunto.
    ''' Tablas dinámicas: DodoM_import_[slug_asunto]_{wdump|fjdump}_{csv|ids}.
    ''' </summary>
    Public Function SqlContrasteWdump(funciones As Funciones, idAsunto As Integer, idUnion As Integer) As String
        ' Without a suffix, no import table name can be formed, so no contrast query is produced.
        Dim sufijo As String = ResolverSufijoWdump(funciones, idAsunto)
        If String.IsNullOrWhiteSpace(sufijo) Then
            Return ""
        End If
        Dim idfW As Long = IdFicheroWdumpUltimo(funciones, idAsunto)
        Dim idfFj As Long = IdFicheroFjdumpUltimo(funciones, idAsunto)
        Dim tCsvW As String = "DodoM_import_" & sufijo & "_wdump_csv"
        Dim tIdsW As String = "DodoM_import_" & sufijo & "_wdump_ids"
        Dim tCsvFj As String = "DodoM_import_" & sufijo & "_fjdump_csv"
        Dim tIdsFj As String = "DodoM_import_" & sufijo & "_fjdump_ids"
        ' A branch is used only when a file exists and both its csv and ids tables exist. AndAlso
        ' skips the information_schema lookups when the file id is 0.
        Dim hayWdump As Boolean = idfW > 0 AndAlso ExisteTablaImport(funciones, tCsvW) AndAlso ExisteTablaImport(funciones, tIdsW)
        Dim hayFjdump As Boolean = idfFj > 0 AndAlso ExisteTablaImport(funciones, tCsvFj) AndAlso ExisteTablaImport(funciones, tIdsFj)
        If Not hayWdump AndAlso Not hayFjdump Then
            Return ""
        End If
        Dim iu As String = idUnion.ToString(CultureInfo.InvariantCulture)
        ' "0" is the value SqlSubqueryUltimaFilaImport treats as "branch disabled".
        Dim sIdFw As String = If(hayWdump, idfW.ToString(CultureInfo.InvariantCulture), "0")
        Dim sIdFfj As String = If(hayFjdump, idfFj.ToString(CultureInfo.InvariantCulture), "0")

        ' Expresiones de la última fila WDUMP (para COALESCE con FJDUMP).
        Dim wGrp1 As String = SqlVacio, wGrp2 As String = SqlVacio, wTipoU As String = SqlVacio,
            wEsp As String = SqlVacio, wZ As String = SqlVacio, wDiam As String = SqlVacio,
            wSch As String = SqlVacio, wMat As String = SqlVacio, wFecha As String = SqlVacio,
            wSold As String = SqlVacio, wWps As String = SqlVacio

        ' Each column is probed separately because a CSV table may lack some headers. Missing
        ' columns keep SqlVacio, so the query never names a column the table does not have.
        If hayWdump Then
            If TieneColumnaImport(funciones, tCsvW, "GROUP_1") Then wGrp1 = SqlTrimLat("w.`GROUP_1`")
            If TieneColumnaImport(funciones, tCsvW, "GROUP_2") Then wGrp2 = SqlTrimLat("w.`GROUP_2`")
            If TieneColumnaImport(funciones, tCsvW, "Weld_Type") Then wTipoU = SqlTrimLat("w.`Weld_Type`")
            If TieneColumnaImport(funciones, tCsvW, "Service_class") Then wEsp = SqlTrimLat("w.`Service_class`")
            If TieneColumnaImport(funciones, tCsvW, "Weld_Cat") Then wZ = SqlTrimLat("w.`Weld_Cat`")
            If TieneColumnaImport(funciones, tCsvW, "Dia_inch") Then wDiam = SqlTrimLat("w.`Dia_inch`")
            If TieneColumnaImport(funciones, tCsvW, "Thickness") Then wSch = SqlTrimLat("w.`Thickness`")
            If TieneColumnaImport(funciones, tCsvW, "Material_Type") Then wMat = SqlTrimLat("w.`Material_Type`")
            If TieneColumnaImport(funciones, tCsvW, "Weld_Date") Then wFecha = SqlTrimLat("w.`Weld_Date`")
            If TieneColumnaImport(funciones, tCsvW, "Welder") Then wSold = SqlTrimLat("w.`Welder`")
            If TieneColumnaImport(funciones, tCsvW, "WPS_No") Then wWps = SqlTrimLat("w.`WPS_No`")
        End If

        ' Expresiones de la última fila FJDUMP (para COALESCE con WDUMP).
        Dim fDiam As String = SqlVacio, fRating As String = SqlVacio, fSv As String = SqlVacio,
            fCat As String = SqlVacio, fTornil As String = SqlVacio, fJunta As String = SqlVacio,
            fFecha As String = SqlVacio, fJointer As String = SqlVacio
        If hayFjdump Then
            If TieneColumnaImport(funciones, tCsvFj, "Diam") Then fDiam = SqlTrimLat("fj.`Diam`")
            If TieneColumnaImport(funciones, tCsvFj, "Rating") Then fRating = SqlTrimLat("fj.`Rating`")
            If TieneColumnaImport(funciones, tCsvFj, "Service_Class") Then fSv = SqlTrimLat("fj.`Service_Class`")
            ' Cat_ wins when both spellings exist; Cat is only probed when Cat_ is absent.
            If TieneColumnaImport(funciones, tCsvFj, "Cat_") Then
                fCat = SqlTrimLat("fj.`Cat_`")
            ElseIf TieneColumnaImport(funciones, tCsvFj, "Cat") Then
                fCat = SqlTrimLat("fj.`Cat`")
            End If
            Dim fBd As String = SqlVacio, fBi As String = SqlVacio
            If TieneColumnaImport(funciones, tCsvFj, "Bolt_Desc") Then fBd = SqlTrimLat("fj.`Bolt_Desc`")
            If TieneColumnaImport(funciones, tCsvFj, "Bolt_Ident") Then fBi = SqlTrimLat("fj.`Bolt_Ident`")
            ' Bolt_Desc is used unless it is blank or equals the literal text
            ' System.Xml.XmlElement; in that case Bolt_Ident is used, or '' if that is blank too.
            ' If only Bolt_Ident exists, fBd is the empty literal, so the CASE always picks
            ' Bolt_Ident. If neither column exists, fTornil stays SqlVacio.
            If fBd <> SqlVacio OrElse fBi <> SqlVacio Then
                fTornil = "CASE WHEN " & fBd & " = " & SqlLit("System.Xml.XmlElement") & " OR " & fBd & " = CONVERT('' USING latin1) " &
                    "THEN IFNULL(NULLIF(" & fBi & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)) " &
                    "ELSE " & fBd & " END"
            End If
            If TieneColumnaImport(funciones, tCsvFj, "Gasket_Desc") Then fJunta = SqlTrimLat("fj.`Gasket_Desc`")
            If TieneColumnaImport(funciones, tCsvFj, "Joint_Date") Then fFecha = SqlTrimLat("fj.`Joint_Date`")
            If TieneColumnaImport(funciones, tCsvFj, "Jointer") Then fJointer = SqlTrimLat("fj.`Jointer`")
        End If

        ' EP = WDUMP -> FJDUMP (fallback). WDUMP manda sobre FJDUMP cuando ambos tienen dato.
        Dim ekd As String = "IFNULL(NULLIF(" & wDiam & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fDiam & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim ekSch As String = "IFNULL(NULLIF(" & wSch & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fRating & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        ' Material, union type and WPS have no FJDUMP counterpart, so they come only from WDUMP or
        ' end as ''.
        Dim ekm As String = "IFNULL(NULLIF(" & wMat & ", CONVERT('' USING latin1)), CONVERT('' USING latin1))"
        Dim ekUni As String = "IFNULL(NULLIF(" & wTipoU & ", CONVERT('' USING latin1)), CONVERT('' USING latin1))"
        Dim akM As String = "IFNULL(NULLIF(" & wEsp & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fSv & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim akAlt As String = "IFNULL(NULLIF(" & wZ & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fCat & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim akHrd As String = "IFNULL(NULLIF(" & wFecha & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fFecha & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim akSol As String = "IFNULL(NULLIF(" & wSold & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fJointer & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim akEsp As String = "IFNULL(NULLIF(" & wWps & ", CONVERT('' USING latin1)), CONVERT('' USING latin1))"
        ' FJDUMP bolting and gasket descriptions fill grupo1 and grupo2 when WDUMP GROUP_1 or
        ' GROUP_2 are blank.
        Dim akGrp1 As String = "IFNULL(NULLIF(" & wGrp1 & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fTornil & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"
        Dim akGrp2 As String = "IFNULL(NULLIF(" & wGrp2 & ", CONVERT('' USING latin1)), IFNULL(NULLIF(" & fJunta & ", CONVERT('' USING latin1)), CONVERT('' USING latin1)))"

        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        ' bd_* columns come from the union's own catalog joins, cast to latin1 text with NULL
        ' turned into ''.
        sb.AppendLine("  " & SqlIfNullLat("CAST(dia.diametro_pulgadas AS CHAR)") & " AS bd_diametro,")
        sb.AppendLine("  " & SqlIfNullLat("sch.schedule") & " AS bd_schedule,")
        sb.AppendLine("  " & SqlIfNullLat("CAST(rat.rating AS CHAR)") & " AS bd_rating,")
        sb.AppendLine("  " & SqlIfNullLat("mat.material") & " AS bd_material,")
        sb.AppendLine("  " & SqlIfNullLat("tu.tipo_union") & " AS bd_tipo_union,")
        sb.AppendLine("  " & SqlIfNullLat("esp.cod_especificacion") & " AS bd_especificacion,")
        sb.AppendLine("  " & SqlIfNullLat("ubi.cod_ubicacion") & " AS bd_zona,")
        ' The weld date is rendered as YYYY-MM-DD text, so it is returned as text like the other
        ' columns.
        sb.AppendLine("  IFNULL(" & SqlLat("DATE_FORMAT(p.fecha_soldado,'%Y-%m-%d')") & ", CONVERT('' USING latin1)) AS bd_weld_date,")
        sb.AppendLine("  IFNULL(" & SqlLat("CAST(p.soldador1 AS CHAR)") & ", CONVERT('' USING latin1)) AS bd_soldador,")
        sb.AppendLine("  IFNULL(" & SqlLat("CAST(p.wps AS CHAR)") & ", CONVERT('' USING latin1)) AS bd_wps,")
        sb.AppendLine("  " & ekd & " AS ep_diametro,")
        sb.AppendLine("  " & ekSch & " AS ep_schedule,")
        sb.AppendLine("  " & ekm & " AS ep_material,")
        sb.AppendLine("  " & ekUni & " AS ep_tipo_union,")
        sb.AppendLine("  " & akM & " AS ep_especificacion,")
        sb.AppendLine("  " & akAlt & " AS ep_zona,")
        sb.AppendLine("  " & akHrd & " AS ep_weld_date,")
        sb.AppendLine("  " & akSol & " AS ep_soldador,")
        sb.AppendLine("  " & akEsp & " AS ep_wps,")
        sb.AppendLine("  " & akGrp1 & " AS ep_grupo1,")
        sb.AppendLine("  " & akGrp2 & " AS ep_grupo2,")
        ' Reports which import supplied the row: WDUMP when its subquery matched, else FJDUMP,
        ' else ''.
        sb.AppendLine("  CASE")
        sb.AppendLine("    WHEN w.id_desglose_csv IS NOT NULL THEN " & SqlLit("WDUMP"))
        sb.AppendLine("    WHEN fj.id_desglose_csv IS NOT NULL THEN " & SqlLit("FJDUMP"))
        sb.AppendLine("    ELSE CONVERT('' USING latin1)")
        sb.AppendLine("  END AS ep_fuente,")
        ' Despite its name, id_fichero_wdump carries the FJDUMP file id when the FJDUMP branch is
        ' the source.
        sb.AppendLine("  CASE")
        sb.AppendLine("    WHEN w.id_desglose_csv IS NOT NULL THEN " & SqlLit(sIdFw))
        sb.AppendLine("    WHEN fj.id_desglose_csv IS NOT NULL THEN " & SqlLit(sIdFfj))
        sb.AppendLine("    ELSE CONVERT('' USING latin1)")
        sb.AppendLine("  END AS id_fichero_wdump")
        sb.AppendLine("FROM gstpr_wm_uniones u")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g")
        sb.AppendLine("  ON g.id_union = u.id_union AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro")
        sb.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.`schedule` AND sch.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_rating rat ON rat.id_rating = g.rating")
        sb.AppendLine("LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
        sb.AppendLine("LEFT JOIN gstpr_wm_ubicacion ubi ON ubi.id_ubicacion = g.zona_trabajo")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_produccion_union p")
        sb.AppendLine("  ON p.id_union = u.id_union AND p.f_eliminar IS NULL")
        ' ON 1=1 attaches the single row, or no row, of each derived table to the union row
        ' without multiplying rows.
        sb.AppendLine("LEFT JOIN " & SqlSubqueryUltimaFilaImport(If(hayWdump, tIdsW, ""), If(hayWdump, tCsvW, ""), iu, sIdFw) & " w ON 1=1")
        sb.AppendLine("LEFT JOIN " & SqlSubqueryUltimaFilaImport(If(hayFjdump, tIdsFj, ""), If(hayFjdump, tCsvFj, ""), iu, sIdFfj) & " fj ON 1=1")
        sb.AppendLine("WHERE u.id_union = " & iu)
        sb.AppendLine("  AND u.f_eliminar IS NULL")
        sb.AppendLine("LIMIT 1")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Looks only in the current schema (DATABASE()). Any error is swallowed and returns False,
    ''' which turns the related branch off instead of raising.
    ''' </summary>
    Private Function ExisteTablaImport(funciones As Funciones, tabla As String) As Boolean
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(tabla) Then
            Return False
        End If
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(
                "SELECT 1 AS ok
 FROM information_schema.TABLES
 WHERE TABLE_SCHEMA = DATABASE()
   AND TABLE_NAME = '" & tabla.Replace("'", "''") & "'
 LIMIT 1")
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used for both WDUMP and FJDUMP tables, through the same column probe.
    ''' </summary>
    Private Function TieneColumnaImport(funciones As Funciones, tabla As String, columna As String) As Boolean
        Return TieneColumnaWdump(funciones, tabla, columna)
    End Function

    Private Function TieneColumnaWdump(funciones As Funciones, tabla As String, columna As String) As Boolean
        ' Column names are compared with UPPER on both sides, so a header stored as weld_type
        ' still matches Weld_Type. Any query error returns False, so the column is treated as
        ' absent.
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(columna) Then
            Return False
        End If
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(
                "SELECT 1 AS ok
 FROM information_schema.COLUMNS
 WHERE TABLE_SCHEMA = DATABASE()
   AND TABLE_NAME = '" & tabla.Replace("'", "''") & "'
   AND UPPER(COLUMN_NAME) = UPPER('" & columna.Replace("'", "''") & "')
 LIMIT 1")
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        Catch
            Return False
        End Try
    End Function

End Module
