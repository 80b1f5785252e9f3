Imports System.Data
Imports System.Globalization
Imports System.Text

''' <summary>
''' Constructores de sentencias SQL para el detalle por rol del circuito
''' (seguimiento del control de calidad). Concentra los filtros y agrupaciones
''' de uniones, la jerarquía de situación de END y los recuentos de la ficha,
''' de manera que los listados, la ficha, el resumen por isométrico y el de
''' spools los comparten sin duplicar las mismas sentencias.
''' </summary>
Public Module CircuitoDetalleConsultas

    ''' <summary>
    ''' Situación del control de ensayos no destructivos (Ends) de cada unión.
    ''' Los valores numéricos DEBEN conservarse: las consultas devuelven la
    ''' situación como un código por fila.
    ''' </summary>
    Public Const EndSinRequerir As Integer = 0
    ''' <summary>
    ''' The per-NDE columns take the MIN of these codes. Renumbering them changes which state a
    ''' joint with several rows for one NDE shows.
    ''' </summary>
    Public Const EndPendiente As Integer = 1
    Public Const EndEnRemesa As Integer = 2
    Public Const EndEjecutado As Integer = 3
    Public Const EndRechazado As Integer = 4

    ' Tipo de unión del circuito, divisor del encargo de Materiales. Compartido
    ' por el detalle y el resumen.
    Public Const GrupoSoldada As String = "SOLDADA"
    Public Const GrupoSoporte As String = "SOPORTE"
    Public Const GrupoRoscada As String = "ROSCADA"
    Public Const GrupoBridada As String = "BRIDADA"
    Public Const GrupoOtra As String = "OTRA"

    ' Columnas que identifican cada unión y acompañan a toda consulta del corte.
    ' Se alias como id_* para que todas las consumidoras reciban los mismos
    ' nombres. El IFNULL a 0 conserva las uniones sin tramo.
    Public Const ColumnasClave As String = "u.id_union AS id_union, u.id_isometrico AS id_isometrico, IFNULL(u.id_tramo, 0) AS id_tramo"

    ''' <summary>Nombres de las columnas clave que identifican cada fila.</summary>
    Public ReadOnly NombresClave() As String = {"id_union", "id_isometrico", "id_tramo"}

    ''' <summary>
    ''' Grupos propios del circuito de producción, en el orden en que aparece
    ''' la columna tipo en los listados y el resumen. "OTRA" (el resto de las
    ''' uniones) no se lista nunca como encargo a Materiales.
    ''' </summary>
    Public ReadOnly Grupos() As String = {GrupoSoldada, GrupoSoporte, GrupoRoscada, GrupoBridada}

    ''' <summary>Símbolo de una situación de END.</summary>
    Public Function SimboloEnd(ByVal estado As Integer) As String
        ' Any other code, EndSinRequerir included, shows no symbol.
        Select Case estado
            Case EndPendiente : Return "X"
            Case EndEnRemesa : Return "O"
            Case EndEjecutado : Return "✓"
            Case EndRechazado : Return "!"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Texto de la situación de END de una unión.</summary>
    Public Function TextoEstadoEnd(ByVal estado As Integer) As String
        Select Case estado
            Case EndPendiente : Return "sin enviar a laboratorio"
            Case EndEnRemesa : Return "en remesa, pendiente de resultado"
            Case EndEjecutado : Return "ejecutado"
            Case EndRechazado : Return "informe rechazado"
            Case Else : Return "no requerido"
        End Select
    End Function

    ''' <summary>
    ''' Situación de un END requerido: rechazado, si tiene informe y éste está
    ''' rechazado; ejecutado, si tiene informe, está liberado o tiene fecha de
    ''' v_b_ok o de n_a; en remesa, si ha ido a una remesa; pendiente en otro caso.
    ''' </summary>
    Public Function SqlExprEstado(Optional ByVal aliasRq As String = "rq") As String
        Dim a As String = aliasRq & "."
        ' The order of the branches matters. A rejected report is tested before the plain report
        ' check because both need a live report row, and rejection also needs liberado = 0. Dates
        ' with year 0 or 1 do not count as set. The result is always 1 to 4, never EndSinRequerir.
        Return "CASE WHEN " & SqlExisteRi(aliasRq, "ri.id_end_informe IS NOT NULL") & " AND " & SqlInformeRechazado(aliasRq) & " THEN " & EndRechazado.ToString(CultureInfo.InvariantCulture) & " WHEN " & SqlExisteRi(aliasRq, "ri.id_end_informe IS NOT NULL") & " THEN " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & " WHEN IFNULL(" & a & "liberado, 0) = 1 THEN " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & " WHEN " & a & "v_b_ok IS NOT NULL AND YEAR(" & a & "v_b_ok) > 1 THEN " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & " WHEN " & a & "n_a IS NOT NULL AND YEAR(" & a & "n_a) > 1 THEN " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & " WHEN " & SqlExisteRi(aliasRq, "ri.id_end_remesa IS NOT NULL") & " THEN " & EndEnRemesa.ToString(CultureInfo.InvariantCulture) & " ELSE " & EndPendiente.ToString(CultureInfo.InvariantCulture) & " END"
    End Function

    ' Existencia de una condición sobre un END relación a la tabla del informe.
    Private Function SqlExisteRi(ByVal aliasRq As String, ByVal condicion As String) As String
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri" &
               " WHERE ri.id_end_requerido = " & aliasRq & ".id_end_requerido" &
               " AND ri.f_eliminar IS NULL AND " & condicion & ")"
    End Function

    ' Informe rechazado: END no liberado con algún sector informado cuyo resultado no es 1.
    Private Function SqlInformeRechazado(ByVal aliasRq As String) As String
        Return "(IFNULL(" & aliasRq & ".liberado, 0) = 0" &
               " AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc" &
               " WHERE sc.id_end_requerido = " & aliasRq & ".id_end_requerido" &
               " AND sc.f_eliminar IS NULL" &
               " AND sc.id_end_requerido_r_i IS NOT NULL" &
               " AND sc.resultado <> 1))"
    End Function

    ''' <summary>Título de un grupo.</summary>
    Public Function TituloGrupo(ByVal grupo As String) As String
        ' The lookup ignores case, and null or unknown codes fall to «Otras».
        Select Case If(grupo, "").ToUpperInvariant()
            Case GrupoSoldada : Return "Soldadas"
            Case GrupoSoporte : Return "Soportes"
            Case GrupoRoscada : Return "Roscadas"
            Case GrupoBridada : Return "Bridadas"
            Case Else : Return "Otras"
        End Select
    End Function

    ''' <summary>
    ''' CASE que clasifica cada unión en su grupo (SOLDADA/SOPORTE/ROSCADA/
    ''' BRIDADA/OTRA). Exige el join previo a gstpr_iso_tipo_union (tu), a los
    ''' datos generales (g) y a las uniones bridadas (b); la bridada domina sobre
    ''' el tipo genérico.
    ''' </summary>
    Public Function SqlExprGrupoUnion() As String
        ' Flanged wins over everything, then support, threaded and welded in that order. A type
        ' flagged for several groups lands in the first that matches. Joints without general data
        ' fall through to OTRA.
        Return "CASE WHEN b.id_union IS NOT NULL OR g.tipo_union IN (10,13,31) THEN '" & GrupoBridada & "' WHEN IFNULL(tu.cuenta_soportes, 0) = 1 THEN '" & GrupoSoporte & "' WHEN IFNULL(tu.cuenta_roscadas, 0) = 1 THEN '" & GrupoRoscada & "' WHEN IFNULL(tu.cuenta_soldadas, 0) = 1 THEN '" & GrupoSoldada & "' ELSE '" & GrupoOtra & "' END"
    End Function

    ''' <summary>
    ''' FROM base del detalle: uniones del asunto con su isométrico, su spool
    ''' y sus datos de ficha (clasificación, diámetro, fecha de fabricación).
    ''' </summary>
    Public Function SqlFromUniones(ByVal idAsunto As Integer) As String
        ' The isometric join is INNER, so joints whose isometric is missing or deleted drop out.
        ' Every other join is LEFT, so missing data leaves NULL columns instead of losing the
        ' joint. The alias "trm" must match the one the circuit filter uses.
        Return CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo" &
               " AND tr.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico" &
               " AND i.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union" &
               " AND g.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales b ON b.id_union = u.id_union" &
               " AND b.f_eliminar IS NULL " &
               "LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro " &
               "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union" &
               " AND p.f_eliminar IS NULL "
    End Function

    ''' <summary>
    ''' Condición que ancla un SELECT a un circuito (queda antes de la
    ''' agrupación/orden).
    ''' </summary>
    Public Function SqlWhereCircuito(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Dim circ As String = idCircuito.ToString(CultureInfo.InvariantCulture)
        ' Uses the same "trm" alias as the FROM built by SqlFromUniones and SqlIdsUniones. It ends
        ' with a space so callers can append AND directly.
        Return "WHERE u.f_eliminar IS NULL AND " & CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(circ, idAsunto, "trm") & " "
    End Function

    ''' <summary>Condición SQL de «fabricada» (fecha de soldado informada).</summary>
    Public Function SqlExprFabricada() As String
        ' A fecha_soldado with year 0 or 1 does not count as welded.
        Return "(p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1)"
    End Function

    ''' <summary>Spool por el tramo de ubicación; tramo sin código es «sin spool».</summary>
    Public Function SqlCodSpool() As String
        ' A joint without tramo, or whose tramo code is blank, shows «sin spool».
        Return "IFNULL(NULLIF(TRIM(tr.cod_tramo), ''), 'sin spool')"
    End Function

    ''' <summary>
    ''' «Cuenta como pulgadas»: uniones de producción que pasan el filtro de
    ''' pulgadas de tubería del circuito.
    ''' </summary>
    Public Function SqlExprCuentaPulgadas() As String
        ' The inch filter is concatenated with no separator, straight after the is_produccion
        ' test.
        Return "(u.is_produccion = '1'" &
               ProduccionPulgadasSql.SqlWhereFiltroPulgadasTuberiaCircuito("u", "tu") & ")"
    End Function

    ''' <summary>Total de pulgadas y las ya fabricadas.</summary>
    Public Function SqlColumnasPulgadas() As String
        Dim cuentaEnbbb As String = SqlExprCuentaPulgadas()
        ' Only joints that pass the inch filter add their diameter, and a missing diameter adds 0.
        ' Joints of 2, 2 and 4 with the last two fabricated give pulgadas 8 and pulgadas_sold 6.
        Return "SUM(IF(" & cuentaEnbbb & ", IFNULL(d.diametro_centesimal, 0), 0)) AS pulgadas, " &
               "SUM(IF(" & cuentaEnbbb & " AND " & SqlExprFabricada() & ", IFNULL(d.diametro_centesimal, 0), 0)) AS pulgadas_sold"
    End Function

    ''' <summary>
    ''' Recuentos de una ficha (uniones, isométricos, spools, fabricadas,
    ''' pulgadas) y por grupo, sobre el FROM base.
    ''' </summary>
    Public Function SqlConteos(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Dim grupo As String = SqlExprGrupoUnion()
        Dim sql As New StringBuilder()
        sql.Append("SELECT COUNT(DISTINCT u.id_union) AS uniones, ")
        sql.Append("COUNT(DISTINCT u.id_isometrico) AS isometricos, ")
        ' COUNT(DISTINCT) ignores NULL, so joints without tramo add no spool.
        sql.Append("COUNT(DISTINCT u.id_tramo) AS spools, ")
        sql.Append("SUM(").Append(SqlExprFabricada()).Append(") AS fabricadas, ")
        sql.Append(SqlColumnasPulgadas())
        For Each g As String In Grupos
            ' One column per listed group, aliased in lower case (soldada, soporte, roscada,
            ' bridada). OTRA gets no column.
            sql.Append(", SUM(").Append(grupo).Append(" = '").Append(g).Append("') AS ").Append(g.ToLowerInvariant())
        Next
        sql.Append(" ").Append(SqlFromUniones(idAsunto))
        sql.Append(SqlWhereCircuito(idCircuito, idAsunto))
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Resumen de la situación de los Ends del circuito (al lado de los
    ''' recuentos de uniones de la ficha). Los requeridos se cuentan por situación.
    ''' </summary>
    Public Function SqlConteosEnd(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Dim estado As String = SqlExprEstado("rq")
        ' COUNT(*) counts requirement rows, so a joint with two NDEs counts twice: joint A with
        ' two and joint B with one give requeridos 3 and uniones_con_end 2. Each row falls in
        ' exactly one of the four sums, and they add up to requeridos. With no rows the sums are
        ' NULL, not 0.
        Return "SELECT COUNT(*) AS requeridos, " &
               "COUNT(DISTINCT rq.id_union) AS uniones_con_end, " &
               "SUM(" & estado & " = " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & ") AS ejecutados, " &
               "SUM(" & estado & " = " & EndEnRemesa.ToString(CultureInfo.InvariantCulture) & ") AS en_remesa, " &
               "SUM(" & estado & " = " & EndPendiente.ToString(CultureInfo.InvariantCulture) & ") AS sin_enviar, " &
               "SUM(" & estado & " = " & EndRechazado.ToString(CultureInfo.InvariantCulture) & ") AS rechazados " &
               "FROM gstpr_wm_end_requeridos rq " &
               "WHERE rq.f_eliminar IS NULL " &
               "AND rq.id_union IN (" & SqlIdsUniones(idCircuito, idAsunto) & ")"
    End Function

    ''' <summary>
    ''' Identificadores de las uniones del circuito por el spool de ubicación.
    ''' </summary>
    Public Function SqlIdsUniones(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Return "SELECT u.id_union " & CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " & SqlWhereCircuito(idCircuito, idAsunto)
    End Function

    ''' <summary>
    ''' Ends presentes en el circuito: columnas dinámicas con la situación.
    ''' El orden lo da el catálogo de Ends.
    ''' </summary>
    Public Function CargarEnds(ByVal fn As Funciones, ByVal idCircuito As Integer, ByVal idAsunto As Integer) As List(Of TipoEnd)
        Dim r As New List(Of TipoEnd)
        Dim t As DataTable = fn.Consulta_datatable_sin_aviso(
            "SELECT DISTINCT en.id_end, en.cod_end, en.orden" &
            " FROM gstpr_wm_end en" &
            " INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end = en.id_end AND rq.f_eliminar IS NULL" &
            " WHERE rq.id_union IN (" & SqlIdsUniones(idCircuito, idAsunto) & ")" &
            " ORDER BY en.orden, en.cod_end", 30)
        ' A failed query gives an empty list. Rows with a NULL id are skipped.
        If t Is Nothing Then Return r
        For Each f As DataRow In t.Rows
            If IsDBNull(f("id_end")) Then Continue For
            r.Add(New TipoEnd(Convert.ToInt32(f("id_end"), CultureInfo.InvariantCulture),
                              Convert.ToString(f("cod_end"), CultureInfo.InvariantCulture)))
        Next
        Return r
    End Function

    ' La unión requiere al menos un END (el requerimiento precede a la situación).
    Private Function SqlExisteRequerido(ByVal extra As String) As String
        ' extra is appended right after the base condition and may use the alias rq, so it must
        ' start with its own AND.
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq" &
               " WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & extra & ")"
    End Function

    '«Sin END requerido» y muestra en el listado de Uniones
    Public Function SqlExprSinEnd() As String
        Return "IF(" & SqlExisteRequerido("") & ", 0, 1)"
    End Function

    ' Filtro opcional por un isométrico.
    Private Function SqlAndIsometrico(ByVal idIsometrico As Integer) As String
        ' Zero or a negative id means no isometric filter and gives an empty string.
        If idIsometrico <= 0 Then Return ""
        Return "AND u.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Consulta del detalle por unión, en el orden del corte (isométrico,
    ''' spool, unión). Cada END se identifica por su columna calculada (su
    ''' «columna de Ends»); las uniones sin ese END toman EndSinRequerir.
    ''' </summary>
    Public Function SqlUniones(ByVal idCircuito As Integer, ByVal idAsunto As Integer,
                               ByVal ends As IList(Of TipoEnd), Optional ByVal filtro As FiltroUniones = Nothing,
                               Optional ByVal ocultarSinEnd As Boolean = False,
                               Optional ByVal idIsometrico As Integer = 0) As String
        Dim sql As New StringBuilder()
        sql.AppendLine("SELECT " & ColumnasClave & ",")
        sql.AppendLine("  i.cod_isometrico AS isometrico,")
        sql.AppendLine("  " & SqlCodSpool() & " AS spool,")
        sql.AppendLine("  u.cod_union AS union_cod,")
        sql.AppendLine("  d.diametro_pulgadas AS diametro,")
        sql.AppendLine("  mat.material AS material,")
        sql.AppendLine("  esp.cod_especificacion AS especificacion,")
        sql.AppendLine("  " & SqlExprGrupoUnion() & " AS tipo,")
        sql.AppendLine("  IF(" & SqlExprFabricada() & ", 'Si', 'No') AS fabricada,")
        sql.AppendLine("  " & SqlExprSinEnd() & " AS sin_end")
        ' Codes that differ only in characters other than letters and digits map to the same
        ' column name.
        For Each te As TipoEnd In ends
            ' A joint can have several live rows for the same NDE. MIN keeps the lowest code, so
            ' pending (1) beats in remesa (2), executed (3) and rejected (4): rows 3 and 1 show 1.
            ' With no row MIN is NULL, and IFNULL turns it into EndSinRequerir.
            sql.AppendLine(",  IFNULL((SELECT MIN(" & SqlExprEstado("rq") & ")" &
                           " FROM gstpr_wm_end_requeridos rq" &
                           " WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" &
                           " AND rq.id_end = " & te.Id.ToString(CultureInfo.InvariantCulture) & "), " &
                           EndSinRequerir.ToString(CultureInfo.InvariantCulture) & ") AS `" & te.Columna & "`")
        Next
        sql.AppendLine(SqlFromUniones(idAsunto))
        sql.AppendLine("LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material")
        sql.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
        sql.AppendLine(SqlWhereCircuito(idCircuito, idAsunto))
        sql.AppendLine(SqlAndIsometrico(idIsometrico))
        If filtro IsNot Nothing AndAlso Not filtro.EsTodas Then
            sql.AppendLine("AND " & filtro.Condicion)
        End If
        If ocultarSinEnd Then sql.AppendLine("AND " & SqlExisteRequerido(""))
        ' Every column the SELECT uses outside an aggregate is listed here, including those read
        ' by the group CASE and the fabricated test. A new selected column must be added here too.
        ' Grouping by u.id_union also gives one row per joint.
        sql.AppendLine("GROUP BY u.id_union, u.id_isometrico, u.id_tramo, i.cod_isometrico, tr.cod_tramo, u.cod_union,")
        sql.AppendLine("  d.diametro_pulgadas, mat.material, esp.cod_especificacion, b.id_union, g.tipo_union,")
        sql.AppendLine("  tu.cuenta_soportes, tu.cuenta_roscadas, tu.cuenta_soldadas, p.fecha_soldado")
        sql.AppendLine("ORDER BY i.cod_isometrico, spool, u.cod_union")
        Return sql.ToString()
    End Function

    ''' <summary>Resumen por isométrico: uniones, fabricadas, pulgadas,
    ''' recuentos por grupo y recuentos de END.</summary>
    Public Function SqlResumenIsometricos(ByVal idCircuito As Integer, ByVal idAsunto As Integer,
                                          Optional ByVal idIsometrico As Integer = 0) As String
        ' Groups by isometric code, so isometrics that share a code merge and report the smallest
        ' id.
        Return SqlResumenPor("MIN(u.id_isometrico) AS id_isometrico, i.cod_isometrico AS isometrico",
                             "i.cod_isometrico", "isometrico",
                             idCircuito, idAsunto, idIsometrico)
    End Function

    ''' <summary>Resumen por spool, agrupado por isométrico y spool.</summary>
    Public Function SqlResumenSpools(ByVal idCircuito As Integer, ByVal idAsunto As Integer,
                                     Optional ByVal idIsometrico As Integer = 0) As String
        ' MIN ignores NULL, so the id is 0 only when no joint of the group has a tramo. All joints
        ' without a spool code in one isometric merge into a single «sin spool» row.
        Return SqlResumenPor("MIN(u.id_isometrico) AS id_isometrico, IFNULL(MIN(u.id_tramo), 0) AS id_tramo," &
                             " i.cod_isometrico AS isometrico, " & SqlCodSpool() & " AS spool",
                             "i.cod_isometrico, " & SqlCodSpool(),
                             "isometrico, spool",
                             idCircuito, idAsunto, idIsometrico)
    End Function

    ' Interno molde de los resúmenes por isométrico y spool.
    Private Function SqlResumenPor(ByVal seleccion As String, ByVal agrupacion As String, ByVal orden As String,
                                   ByVal idCircuito As Integer, ByVal idAsunto As Integer,
                                   ByVal idIsometrico As Integer) As String
        Dim sql As New StringBuilder()
        sql.AppendLine("SELECT " & seleccion & ",")
        sql.AppendLine("  COUNT(*) AS uniones,")
        sql.AppendLine("  SUM(" & SqlExprFabricada() & ") AS fabricadas,")
        ' The fabricated test is never NULL, so fabricadas plus sin_fabricar always equals
        ' uniones.
        sql.AppendLine("  SUM(NOT " & SqlExprFabricada() & ") AS sin_fabricar,")
        sql.AppendLine("  " & SqlColumnasPulgadas() & ",")
        For Each g As String In Grupos
            ' Each group column ends with a comma because the END columns follow.
            sql.AppendLine("  SUM(" & SqlExprGrupoUnion() & " = '" & g & "') AS " & g.ToLowerInvariant() & ",")
        Next
        ' end_req also counts rejected requirements, which have no column here. For 3 required
        ' with 1 rejected, end_ok + end_remesa + end_pdte is 2. IFNULL makes joints without
        ' requirements add 0.
        sql.AppendLine("  SUM(IFNULL(e.end_req, 0)) AS end_req,")
        sql.AppendLine("  SUM(IFNULL(e.end_ok, 0)) AS end_ok,")
        sql.AppendLine("  SUM(IFNULL(e.end_remesa, 0)) AS end_remesa,")
        sql.AppendLine("  SUM(IFNULL(e.end_pdte, 0)) AS end_pdte")
        sql.AppendLine(SqlFromUniones(idAsunto))
        ' The subquery has one row per joint, so this join does not multiply the joint rows that
        ' COUNT(*) counts.
        sql.AppendLine("LEFT JOIN (" & SqlEndPorUnion(idCircuito, idAsunto) & ") e ON e.id_union = u.id_union")
        sql.AppendLine(SqlWhereCircuito(idCircuito, idAsunto))
        sql.AppendLine(SqlAndIsometrico(idIsometrico))
        sql.AppendLine("GROUP BY " & agrupacion)
        sql.AppendLine("ORDER BY " & orden)
        Return sql.ToString()
    End Function

    'Situación de los END requeridos de un circuito, por Unión.
    Private Function SqlEndPorUnion(ByVal idCircuito As Integer, ByVal idAsunto As Integer) As String
        Dim estado As String = SqlExprEstado("rq")
        Return "SELECT rq.id_union," &
               " COUNT(*) AS end_req," &
               " SUM(" & estado & " = " & EndEjecutado.ToString(CultureInfo.InvariantCulture) & ") AS end_ok," &
               " SUM(" & estado & " = " & EndEnRemesa.ToString(CultureInfo.InvariantCulture) & ") AS end_remesa," &
               " SUM(" & estado & " = " & EndPendiente.ToString(CultureInfo.InvariantCulture) & ") AS end_pdte" &
               " FROM gstpr_wm_end_requeridos rq" &
               " WHERE rq.f_eliminar IS NULL" &
               " AND rq.id_union IN (" & SqlIdsUniones(idCircuito, idAsunto) & ")" &
               " GROUP BY rq.id_union"
    End Function

    ''' <summary>Columna calculada de un tipo de END, a partir de su código.</summary>
    Public NotInheritable Class TipoEnd
        Public ReadOnly Id As Integer
        Public ReadOnly Cod As String
        Public ReadOnly Columna As String

        Public Sub New(ByVal id As Integer, ByVal cod As String)
            Me.Id = id
            Me.Cod = If(cod, "").Trim()
            ' Every character that is not a letter or digit becomes "_": "RT-1" gives end_RT_1,
            ' and an empty or null code gives end_.
            Me.Columna = "end_" &
                         New String(Me.Cod.Select(Function(ch) If(Char.IsLetterOrDigit(ch), ch, "_"c)).ToArray())
        End Sub
    End Class

    ''' <summary>
    ''' Filtro consultable del detalle: «Todas» o «END en remesa», por
    ''' ejemplo. Expone la etiqueta y también la condición necesaria respecto
    ''' de la unión para la query.
    ''' </summary>
    Public NotInheritable Class FiltroUniones
        Public ReadOnly Etiqueta As String
        Public ReadOnly Condicion As String

        Private Sub New(ByVal etiqueta As String, ByVal condicion As String)
            Me.Etiqueta = If(etiqueta, "")
            Me.Condicion = If(condicion, "")
        End Sub

        Public ReadOnly Property EsTodas As Boolean
            Get
                ' Any filter with an empty condition behaves as Todas and adds nothing to the
                ' query.
                Return Condicion.Length = 0
            End Get
        End Property

        Public Shared Function Todas() As FiltroUniones
            Return New FiltroUniones("todas", "")
        End Function

        Public Shared Function Fabricadas() As FiltroUniones
            Return New FiltroUniones("fabricadas", SqlExprFabricada())
        End Function

        Public Shared Function Grupo(ByVal codGrupo As String) As FiltroUniones
            ' The label looks the code up ignoring case, while the condition compares the code as
            ' given. Backslashes and quotes are escaped for the literal.
            Return New FiltroUniones(TituloGrupo(codGrupo).ToLowerInvariant(),
                                     SqlExprGrupoUnion() & " = '" & If(codGrupo, "").Replace("\", "\\").Replace("'", "''") & "'")
        End Function

        Public Shared Function ConEnd() As FiltroUniones
            Return New FiltroUniones("con END requerido", SqlExisteRequerido(""))
        End Function

        Public Shared Function EnEstado(ByVal estado As Integer) As FiltroUniones
            ' The state expression only yields 1 to 4, so any other value, EndSinRequerir
            ' included, matches no joint.
            Return New FiltroUniones("END " & TextoEstadoEnd(estado),
                                     SqlExisteRequerido(" AND " & SqlExprEstado("rq") & " = " & estado.ToString(CultureInfo.InvariantCulture)))
        End Function
    End Class

End Module
