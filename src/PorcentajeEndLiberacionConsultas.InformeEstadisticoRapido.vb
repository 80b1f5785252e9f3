' Builds MySQL query text for END percentage reports and marking lists, and decides whether a
' report is read from the precomputed DodoM_porcentaje_end_ambito_estado rows or counted live from
' the union tables. ResolverEstrategiaAnalisis is the single decision point, and the
' Preferir/Necesita helpers only compare its result. The Sql* builders assemble SELECT text and
' append filter fragments that begin with " AND " and refer to aliases such as i or ae from the
' outer query. Numbers are written with the invariant culture and text goes through literal
' helpers, so every EjecutarConsulta call here passes an empty parameter callback.
Imports System.Data
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "Informe estadístico rápido"

    ' --- DodoM_porcentaje_end_ambito_estado: alcance parcial SIN regla ENd + SIN crits TU/zona ----
    ' Solo aplica si existe snapshot con total_uniones (recalculo aplica regla negocio + alcance por union).
    Private Function SqlInformePivotDesdeAmbitoEstado(f As FiltroInformeEndAreas) As String
        ' The asunto id is written into the SQL text itself, both on the isometric join and in the
        ' WHERE clause, so only rows of this asunto are summed.
        Dim idA = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim sqlAlcance = SqlFiltroAmbitoEstadoAlcance(f)
        Dim sqlGuion = SqlLiteralGuionLatin1()
        Dim sqlTot = importacion_datos_cliente.SqlLiteralLatin1("Total")
        ' The drill level decides how finely rows are split: below 2 by area and END only, at 2
        ' also by circuit, and at 3 or more also by isometric and line. For example, drill 2
        ' selects IFNULL(uc.id_circuito, 0) and the real circuit code, while isometric and line
        ' stay as the dash literal.
        Dim drill = ResolverNivelDrillInforme(f)
        ' The line join is needed only from level 3, where l.linea is selected and grouped.
        Dim joinLin = If(drill >= 3, SqlJoinInformeLinea(), "")
        Dim idCirSrc = If(drill >= 2, "IFNULL(uc.id_circuito, 0)", "0")
        Dim idIsoSrc = If(drill >= 3, "i.id_isometrico", "0")
        Dim codCir = If(drill >= 2, SqlIfNullLatin1("ct.cod_circuito", "-"), sqlGuion)
        Dim codIso = If(drill >= 3, SqlIfNullLatin1("i.cod_isometrico", "-"), sqlGuion)
        Dim codLin = If(drill >= 3, SqlIfNullLatin1("l.linea", "-"), sqlGuion)
        ' grpCols must list every non-aggregated column that the current drill level selects. If a
        ' dimension is added to the SELECT without also adding it here, the grouping no longer
        ' matches the selected columns.
        Dim grpCols = "i.id_contrato_unidad, ru.cod_unidad, en.id_end, en.cod_end"
        If drill >= 2 Then grpCols &= ", uc.id_circuito, ct.cod_circuito"
        If drill >= 3 Then grpCols &= ", i.id_isometrico, i.cod_isometrico, l.linea"

        ' Columns that the snapshot cannot break down are filled with constants so the result has
        ' the same column set as the other pivot sources: technician, specification, joint type,
        ' zone and diameter are dashes, campo_taller is "Total", and percentage, marked and
        ' in-remesa counts are 0. uniones_ensayadas repeats end_realizados. The join fragment from
        ' SqlJoinUnionCircuitoIsometrico must provide the uc and ct aliases that are used from
        ' drill level 2.
        Return $"
SELECT
  i.id_contrato_unidad,
  {SqlExprCodAreaLatin1()} AS cod_area,
  {idCirSrc} AS id_circuito,
  {codCir} AS cod_circuito,
  {idIsoSrc} AS id_isometrico,
  {codIso} AS cod_isometrico,
  {codLin} AS cod_linea,
  {sqlGuion} AS tecnico_calidad,
  {sqlTot} AS campo_taller,
  {sqlGuion} AS especificacion,
  {sqlGuion} AS tipo_union,
  {sqlGuion} AS zona,
  {sqlGuion} AS diametro,
  en.cod_end,
  0 AS porcentaje,
  SUM(ae.total_uniones) AS uniones_total,
  SUM(ae.end_requeridos) AS ensayos_requeridos,
  SUM(ae.end_realizados) AS ensayos_realizados,
  SUM(ae.end_pendientes) AS ensayos_pendientes,
  0 AS uniones_marcadas,
  0 AS uniones_en_remesa,
  SUM(ae.end_realizados) AS uniones_ensayadas
FROM DodoM_porcentaje_end_ambito_estado ae
INNER JOIN gstpr_wm_end en ON en.id_end = ae.id_end
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = {idA}
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
{SqlJoinUnionCircuitoIsometrico()}
{joinLin}
WHERE ae.id_asunto = {idA} AND ae.ambito = 'ISOMETRICO'{sqlAlcance}
GROUP BY {grpCols}
ORDER BY cod_area, cod_circuito, cod_linea, cod_isometrico, cod_end"
    End Function

    ''' <summary>
    ''' Counts distinct live unions per area, skipping unions that are deleted or annulled, with the
    ''' report filter from SqlFiltroInformeEnd appended to the WHERE clause. Rows are grouped by
    ''' contract unit, so two units that share a cod_unidad produce two rows with the same cod_area.
    ''' </summary>
    Private Function SqlUnionesSoldadasPorArea(f As FiltroInformeEndAreas) As String
        Dim sqlExtra As String = SqlFiltroInformeEnd(f, False)
        Return "
SELECT
  " & SqlExprCodAreaLatin1() & " AS cod_area,
  COUNT(DISTINCT u.id_union) AS uniones
" & SqlFromUnionesSinReglaEnd(f.IdAsunto) & "
" & SqlJoinInformeDimensiones(f.IdAsunto) & "
" & SqlJoinInformeLinea() & "
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & sqlExtra & "
GROUP BY i.id_contrato_unidad, ru.cod_unidad
ORDER BY cod_area"
    End Function

    ' --- Análisis Etapa 2: exactitud comparada con seguimiento operativo (DodoM_porcentaje_end_ambito_estado) ----

    Public Function CargarInformePivotDesdeAmbitoEstado(f As FiltroInformeEndAreas) As DataTable
        ' A missing filter or a non-positive asunto gives an empty table with no columns, and no
        ' query is run.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return EjecutarConsulta(SqlInformePivotDesdeAmbitoEstado(f),
            Sub(cmd)
            End Sub, 0)
    End Function

#End Region

    ''' <summary>
    ''' The snapshot holds no specification, joint type, zone or diameter dimension, so the rollup
    ''' is allowed only when FiltrosFinosImpidenRollupAmbitoEstado finds none of those four filters
    ''' blocking it.
    ''' </summary>
    Public Function PuedeUsarAnalisisAmbitoEstado(f As FiltroInformeEndAreas) As Boolean
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        Return Not FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro)
    End Function

    ''' <summary>
    ''' Decides the strategy in a fixed order. Forcing live unions, a missing filter or asunto &lt;=
    ''' 0 gives UnionEndUtRxMemoria, and so does PrevisionObra. With no blocking fine filters, the
    ''' rollup is used if the snapshot has data for the asunto; otherwise the SQL aggregate is used.
    ''' Any blocking fine filter falls back to UnionEndUtRxMemoria.
    ''' </summary>
    Public Function ResolverEstrategiaAnalisis(f As FiltroInformeEndAreas, modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd, Optional forzarUnionViva As Boolean = False) As PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd
        If forzarUnionViva OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.UnionEndUtRxMemoria

        If modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra Then
            ' Consulta agregada por area desde cero: sin snapshot, sin precalculo.
            Return PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.UnionEndUtRxMemoria
        End If

        If PuedeUsarAnalisisAmbitoEstado(f) AndAlso AmbitoEstadoTieneDatos(f.IdAsunto) Then
            Return PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AmbitoEstadoRollup
        End If

        ' This repeats the fine-filter test from PuedeUsarAnalisisAmbitoEstado, so reaching
        ' AgregadoSqlProducido means the filters allowed a rollup but AmbitoEstadoTieneDatos
        ' reported no snapshot rows.
        If Not FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro) Then
            Return PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AgregadoSqlProducido
        End If

        Return PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.UnionEndUtRxMemoria
    End Function

    Public Function NecesitaSnapshotUnionEndUtRx(f As FiltroInformeEndAreas,
                                                 modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                 Optional forzarUnionViva As Boolean = False) As Boolean
        Return ResolverEstrategiaAnalisis(f, modo, forzarUnionViva) = PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.UnionEndUtRxMemoria
    End Function

    Public Function PreferirAnalisisAmbitoEstado(f As FiltroInformeEndAreas, modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As Boolean
        Return ResolverEstrategiaAnalisis(f, modo) = PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AmbitoEstadoRollup
    End Function

    Public Function PreferirAnalisisAgregadoSql(f As FiltroInformeEndAreas,
                                                modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                Optional forzarUnionViva As Boolean = False) As Boolean

        Return ResolverEstrategiaAnalisis(f, modo, forzarUnionViva) = PorcentajeEndLiberacionAnalisis.EstrategiaAnalisisEnd.AgregadoSqlProducido
    End Function

    ''' <summary>
    ''' True for any strategy other than UnionEndUtRxMemoria, which covers both the snapshot rollup
    ''' and the SQL aggregate.
    ''' </summary>
    Public Function PreferirAnalisisRapido(f As FiltroInformeEndAreas,
                                           modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                           Optional forzarUnionViva As Boolean = False) As Boolean

        Return Not NecesitaSnapshotUnionEndUtRx(f, modo, forzarUnionViva)
    End Function

    ''' <summary>
    ''' Builds the scope restrictions for ISOMETRICO snapshot rows by appending " AND ..." fragments
    ''' that refer to the outer alias i. When nothing is set, the result is just
    ''' SqlFiltroAmbitoEstadoExtra. Each filter that is set adds its own condition, so every set
    ''' condition must hold.
    ''' </summary>
    Private Function SqlFiltroAmbitoEstadoAlcance(f As FiltroInformeEndAreas) As String
        Dim partes As New List(Of String)

        If f.IdContratoUnidad > 0 Then
            partes.Add($" AND i.id_contrato_unidad = {f.IdContratoUnidad.ToString(CultureInfo.InvariantCulture)}")
        End If

        ' Keeps an isometric only if at least one of its unions is not deleted, has f_anular null
        ' or 0, and belongs to the requested circuit. The id filter and the code filter below are
        ' independent, so giving both requires both to match.
        If f.IdCircuito > 0 Then
            partes.Add($" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux " &
                       $"WHERE ux.id_isometrico = i.id_isometrico AND ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0 " &
                       $"AND ux.id_circuito = {f.IdCircuito.ToString(CultureInfo.InvariantCulture)})")
        End If

        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            partes.Add($" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux INNER JOIN gstpr_wm_circuitos ctx " &
                       $"ON ctx.id_circuito = ux.id_circuito AND ctx.f_eliminar IS NULL " &
                       $"WHERE ux.id_isometrico = i.id_isometrico AND ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0 " &
                       $"AND ctx.cod_circuito = {importacion_datos_cliente.SqlLiteralLatin1(f.CodCircuito.Trim())})")
        End If

        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            partes.Add(" AND " & SqlExistsTecnicoCalidad(f.IdAsunto, f.NombreTecnico))
        End If

        ' Returns an empty string unless campo taller is C or T and the asunto has a zone code for
        ' it; in that case nothing is appended.
        Dim exCampoTaller = SqlFiltroCampoTallerInformeAmbitoEstado(f)
        If Not String.IsNullOrEmpty(exCampoTaller) Then partes.Add(exCampoTaller)

        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            partes.Add($" AND EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_isometrico_generales gi_f " &
                       $"INNER JOIN gstpr_iso_linea l_f ON l_f.id_linea = gi_f.linea AND l_f.f_eliminar IS NULL " &
                       $"WHERE gi_f.id_isometrico = i.id_isometrico AND gi_f.f_eliminar IS NULL " &
                       $"AND l_f.linea = {importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim())})")
        End If

        ' Fragments are joined in the order they were added, and each carries its own leading "
        ' AND ", so the result attaches directly after the fixed WHERE condition.
        Return String.Concat(partes.ToArray()) & SqlFiltroAmbitoEstadoExtra(f)
    End Function

    ''' <summary>Campo taller 'C' o 'T': exige union cuya zona de trabajo coincida con la zona configurada en el asunto.</summary>
    Private Function SqlFiltroCampoTallerInformeAmbitoEstado(f As FiltroInformeEndAreas) As String
        ' The ambito snapshot cannot tell campo from taller, so the choice is turned into a zone
        ' check on the isometric's unions. C takes CodZona1 and T takes CodZona2, in any letter
        ' case.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""
        Dim zp = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim cod = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), zp.CodZona1, zp.CodZona2)
        cod = If(cod, "").Trim()
        If String.IsNullOrWhiteSpace(cod) Then Return ""
        Dim idGrupoTu = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        ' The TU group restriction is added only when the asunto has a positive group id;
        ' otherwise locations of any group can match.
        Dim exGrupo = If(idGrupoTu.HasValue AndAlso idGrupoTu.Value > 0, $" AND ub_ct.id_grupo_tu = {idGrupoTu.Value.ToString(CultureInfo.InvariantCulture)}", "")
        ' Matches an isometric when at least one of its active unions has a work zone whose
        ' location code equals the configured one, ignoring case and surrounding spaces.
        Return $" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones u_ct" &
               " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g_ct" &
               "   ON g_ct.id_union = u_ct.id_union AND g_ct.f_eliminar IS NULL" &
               " INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo" &
               " WHERE u_ct.id_isometrico = i.id_isometrico AND u_ct.f_eliminar IS NULL AND IFNULL(u_ct.f_anular, 0) = 0" & exGrupo &
               " AND UPPER(TRIM(ub_ct.cod_ubicacion)) = UPPER(" & SqlLit(cod) & "))"
    End Function

    ''' <summary>
    ''' Reads the snapshot at the level configured for the asunto. AREA rows are already per
    ''' contract unit and join straight to the unit. Otherwise ISOMETRICO rows are joined to their
    ''' isometric and rolled up to its area. Both branches return the same columns, and
    ''' MAX(f_calculo) reports the latest calculation time among the summed rows.
    ''' </summary>
    Private Function SqlAnalisisDesdeAmbitoEstado(f As FiltroInformeEndAreas) As String
        Dim idA = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        If AmbitoEstadoConfigurado(f.IdAsunto) = "AREA" Then
            Dim sqlAlcance = SqlFiltroAmbitoEstadoAlcanceArea(f)
            ' When the contract unit has no unit code, cod_area falls back to '#' followed by the
            ' ambito id, so the area still gets a non-null label.
            Return $"
SELECT
  ae.ambito_id AS id_contrato_unidad,
  COALESCE(CONVERT(ru.cod_unidad USING latin1), CONCAT('#', ae.ambito_id)) AS cod_area,
  en.cod_end,
  SUM(ae.total_uniones) AS uniones,
  SUM(ae.end_requeridos) AS end_requeridos,
  SUM(ae.end_realizados) AS end_realizados,
  SUM(ae.end_pendientes) AS end_pendientes,
  MAX(ae.f_calculo) AS f_calculo
FROM DodoM_porcentaje_end_ambito_estado ae
INNER JOIN gstpr_wm_end en ON en.id_end = ae.id_end
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ae.ambito_id
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
WHERE ae.id_asunto = {idA} AND ae.ambito = 'AREA'{sqlAlcance}
GROUP BY ae.ambito_id, ru.cod_unidad, en.cod_end
ORDER BY cod_area, cod_end"
        End If
        Dim sqlAlcanceIso = SqlFiltroAmbitoEstadoAlcance(f)
        Return $"
SELECT
  i.id_contrato_unidad,
  {SqlExprCodAreaLatin1()} AS cod_area,
  en.cod_end,
  SUM(ae.total_uniones) AS uniones,
  SUM(ae.end_requeridos) AS end_requeridos,
  SUM(ae.end_realizados) AS end_realizados,
  SUM(ae.end_pendientes) AS end_pendientes,
  MAX(ae.f_calculo) AS f_calculo
FROM DodoM_porcentaje_end_ambito_estado ae
INNER JOIN gstpr_wm_end en ON en.id_end = ae.id_end
INNER JOIN gstpr_wm_isometricos i
  ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = {idA}
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
WHERE ae.id_asunto = {idA} AND ae.ambito = 'ISOMETRICO'{sqlAlcanceIso}
GROUP BY i.id_contrato_unidad, ru.cod_unidad, en.cod_end
ORDER BY cod_area, cod_end"
    End Function

    ''' <summary>Campo taller 'C' o 'T' para ambito AREA: exige alguna union del iso cuya zona coincida (mismo filtro que en SqlFiltroCampoTallerInformeAmbitoEstado).</summary>
    Private Function SqlFiltroCampoTallerInformeAmbitoEstadoArea(f As FiltroInformeEndAreas) As String
        ' Works like the isometric version, but it is correlated on ae.ambito_id as the contract
        ' unit, because the AREA query has no i alias. It also converts the location code to
        ' latin1 before comparing.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""
        Dim zp = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim cod = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), zp.CodZona1, zp.CodZona2)
        cod = If(cod, "").Trim()
        If String.IsNullOrWhiteSpace(cod) Then Return ""
        Dim idGrupoTu = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        Dim exGrupo = If(idGrupoTu.HasValue AndAlso idGrupoTu.Value > 0, $" AND ub_ct.id_grupo_tu = {idGrupoTu.Value.ToString(CultureInfo.InvariantCulture)}", "")
        Dim idA = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Return $" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones u_ct" &
               $" INNER JOIN gstpr_wm_isometricos i_ct ON i_ct.id_isometrico = u_ct.id_isometrico" &
               $"   AND i_ct.f_eliminar IS NULL AND i_ct.id_asunto = {idA}" &
               $"  AND i_ct.id_contrato_unidad = ae.ambito_id" &
               " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g_ct" &
               "   ON g_ct.id_union = u_ct.id_union AND g_ct.f_eliminar IS NULL" &
               " INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo" &
               " WHERE u_ct.f_eliminar IS NULL AND IFNULL(u_ct.f_anular, 0) = 0" & exGrupo &
               " AND UPPER(TRIM(CONVERT(ub_ct.cod_ubicacion USING latin1))) = UPPER(" & SqlLit(cod) & "))"
    End Function

    ''' <summary>
    ''' Counts unions per area from the snapshot. Within one ambito, MAX takes the largest
    ''' total_uniones across its rows instead of adding them up. For example, an isometric with
    ''' three END rows of 40 unions each counts as 40, not 120.
    ''' </summary>
    Private Function SqlUnionesPorAreaDesdeAmbitoEstado(f As FiltroInformeEndAreas) As String
        Dim idA = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        If AmbitoEstadoConfigurado(f.IdAsunto) = "AREA" Then
            Dim sqlAlcance = SqlFiltroAmbitoEstadoAlcanceArea(f)
            Return $"
SELECT
  COALESCE(CONVERT(ru.cod_unidad USING latin1), CONCAT('#', ae.ambito_id)) AS cod_area,
  MAX(ae.total_uniones) AS uniones
FROM DodoM_porcentaje_end_ambito_estado ae
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ae.ambito_id
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
WHERE ae.id_asunto = {idA} AND ae.ambito = 'AREA'{sqlAlcance}
GROUP BY ae.ambito_id, ru.cod_unidad
ORDER BY cod_area"
        End If
        ' Takes the largest total for each isometric first, then adds those per area. For example,
        ' two isometrics with 40 and 25 unions in one area give 65.
        Dim sqlAlcanceIso = SqlFiltroAmbitoEstadoAlcance(f)
        Return $"
SELECT
  cod_area,
  SUM(uniones_iso) AS uniones
FROM (
  SELECT
    {SqlExprCodAreaLatin1()} AS cod_area,
    ae.ambito_id AS id_isometrico,
    MAX(ae.total_uniones) AS uniones_iso
  FROM DodoM_porcentaje_end_ambito_estado ae
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = ae.ambito_id AND i.f_eliminar IS NULL AND i.id_asunto = {idA}
  LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
  LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
  WHERE ae.id_asunto = {idA} AND ae.ambito = 'ISOMETRICO'{sqlAlcanceIso}
  GROUP BY i.id_contrato_unidad, ru.cod_unidad, ae.ambito_id
) por_iso
GROUP BY cod_area
ORDER BY cod_area"
    End Function

    Public Function CargarAnalisisAmbitoEstado(f As FiltroInformeEndAreas) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return EjecutarConsulta(SqlAnalisisDesdeAmbitoEstado(f),
            Sub(cmd)
            End Sub, 0)
    End Function

    ''' <summary>
    ''' Keys are trimmed and compared without regard to case. A null union count becomes 0, and a
    ''' repeated key keeps the value of the last row read. An empty dictionary is returned when the
    ''' snapshot cannot be used for these filters or has no data for the asunto.
    ''' </summary>
    Public Function CargarUnionesPorAreaDesdeAmbitoEstadoMapa(f As FiltroInformeEndAreas) As Dictionary(Of String, Integer)
        Dim res As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return res
        If Not PuedeUsarAnalisisAmbitoEstado(f) OrElse Not AmbitoEstadoTieneDatos(f.IdAsunto) Then Return res
        Dim dt As DataTable = EjecutarConsulta(SqlUnionesPorAreaDesdeAmbitoEstado(f),
            Sub(cmd)
            End Sub, 0)
        If dt Is Nothing Then Return res
        For Each row As DataRow In dt.Rows
            If row.IsNull("cod_area") Then Continue For
            Dim cod = Convert.ToString(row("cod_area"), CultureInfo.InvariantCulture).Trim()
            Dim uni = If(row.IsNull("uniones"), 0, Convert.ToInt32(row("uniones"), CultureInfo.InvariantCulture))
            res(cod) = uni
        Next
        Return res
    End Function

    Public Function CargarUnionesSoldadasPorAreaMapa(f As FiltroInformeEndAreas) As Dictionary(Of String, Integer)
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ' An empty result from the snapshot, whether because it is unusable, has no data or
        ' matched no rows for the filters, leads to the live count of unions.
        Dim porAmbito = CargarUnionesPorAreaDesdeAmbitoEstadoMapa(f)
        If porAmbito.Count > 0 Then Return porAmbito

        Dim res As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim dt As DataTable = EjecutarConsulta(SqlUnionesSoldadasPorArea(f),
            Sub(cmd)
            End Sub, 0)
        If dt Is Nothing Then Return res
        For Each row As DataRow In dt.Rows
            If row.IsNull("cod_area") Then Continue For
            Dim cod = Convert.ToString(row("cod_area"), CultureInfo.InvariantCulture).Trim()
            Dim uni = If(row.IsNull("uniones"), 0, Convert.ToInt32(row("uniones"), CultureInfo.InvariantCulture))
            res(cod) = uni
        Next
        Return res
    End Function

    ''' <summary>SQL de marcaje aplicando el mismo filtro que la card rapida WM (mismo alcance, sin end_calculo).</summary>
    Public Function SqlListaFiltroRapidoMarcajeEnd(idAsunto As Integer, f As FiltroMarcajeEnd, codEnd As String, estadoEnd As String) As String
        ' When an argument is missing, a query that always returns no rows is used, so callers
        ' such as ContarFiltroRapidoMarcajeEnd still get a valid subquery that counts 0.
        If idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(codEnd) OrElse String.IsNullOrWhiteSpace(estadoEnd) Then
            Return "SELECT 1 WHERE 1 = 0"
        End If
        ' With no filter given, a new one that carries only the asunto is used.
        Dim fd As FiltroMarcajeEnd = If(f, New FiltroMarcajeEnd() With {.IdAsunto = idAsunto})
        ' Evita aplicar dos filtros :codEnd (fijo del tile + f.CodEnd del filtro UI).
        Dim fSinEnd = fd.CopiaSinCodEnd()
        ' Fijar codEnd de la card: el slot ya identifica el END (coincide con lista WM / informe).
        fSinEnd.CodEnd = codEnd.Trim()
        ' end_calculo = 'no' + no cruzado: mismo alcance que el Marcaje avanzado y la card rapida WM (la card no enriquece con ECP ni filtra por end_calculo).
        Dim inner = SqlDetalleMarcajeEnd(idAsunto, codEnd.Trim(), fSinEnd.CodIsometrico, fSinEnd.BatchNo, fSinEnd, False, 0)
        ' The outer query keeps only rows whose state equals estadoEnd after trimming and
        ' lowercasing. confirmado is 'A' for ok_sin_informe, 'N/A' for n_a_sin_informe and empty
        ' for any other state. Null remesa and informe values are shown as empty strings.
        Return $"
SELECT
  fr.id_union,
  fr.id_end,
  fr.cod_isometrico,
  fr.cod_linea,
  fr.cod_union,
  fr.cod_end,
  fr.especificacion,
  fr.tipo_union,
  fr.zona,
  fr.diametro,
  fr.cod_soldado,
  IFNULL(fr.remesa, '') AS remesa,
  IFNULL(fr.informe, '') AS informe,
  fr.estado_end,
  CASE
    WHEN fr.estado_end = 'ok_sin_informe' THEN 'A'
    WHEN fr.estado_end = 'n_a_sin_informe' THEN 'N/A'
    ELSE ''
  END AS confirmado,
  {TextoEstadoVisibleDetalleMarcajeSql("fr.estado_end", "fr.remesa", "fr.informe")} AS estado_visible
FROM ({inner}) fr
WHERE fr.estado_end = {SqlLit(estadoEnd.Trim().ToLowerInvariant())}
ORDER BY fr.cod_isometrico, fr.cod_linea, fr.cod_union"
    End Function

    ''' <summary>
    ''' Returns a CASE expression that turns the state codes into display text. The expressions
    ''' passed in are pasted into the SQL unchanged. For example, informe_rechazado with informe
    ''' 'X1' and no sectors gives 'X1', and an empty informe gives 'Informe'. Any state not listed
    ''' gives 'Sin marcar'.
    ''' </summary>
    Private Function TextoEstadoVisibleDetalleMarcajeSql(estadoExpr As String, remesaExpr As String, informeExpr As String, Optional sectoresExpr As String = "") As String
        ' sectoresExpr: expresion SQL opcional con los sectores de rechazo del informe. Se anade tras el
        ' nombre separados por " · " SOLO cuando hay rechazo (CONCAT_WS omite el fragmento NULL), sin generar
        ' una columna aparte en la consulta. Vacio o espacios = no anade sectores (mismo texto que siempre).
        Dim seg As String = If(String.IsNullOrWhiteSpace(sectoresExpr), "NULL", sectoresExpr)
        Return $"CASE WHEN {estadoExpr} = 'ok_sin_informe' THEN 'OK sin informe' WHEN {estadoExpr} = 'n_a_sin_informe' THEN 'N/A sin informe' WHEN {estadoExpr} = 'informe_rechazado' THEN CONCAT_WS(' · ', IFNULL(NULLIF({informeExpr}, ''), 'Informe'), NULLIF(IFNULL({seg}, ''), '')) WHEN {estadoExpr} = 'liberado' THEN 'Liberado' WHEN {estadoExpr} = 'informe' THEN CONCAT('Informe ', IFNULL({informeExpr}, '')) WHEN {estadoExpr} = 'remesa' THEN CONCAT('Remesa ', IFNULL({remesaExpr}, '')) WHEN {estadoExpr} = 'marcado' THEN 'Marcado' ELSE 'Sin marcar' END"
    End Function

    Public Function ContarFiltroRapidoMarcajeEnd(idAsunto As Integer, f As FiltroMarcajeEnd, codEnd As String, estadoEnd As String) As Integer
        ' Wraps the list query in a COUNT so the filtering matches exactly what the list shows.
        Dim sql = "SELECT COUNT(*) AS n FROM (" & SqlListaFiltroRapidoMarcajeEnd(idAsunto, f, codEnd, estadoEnd) & ") q"
        Try
            Dim dt = EjecutarConsulta(sql, Sub(cmd)
                                           End Sub, 0)
            ' A missing table or a table with no rows counts as 0.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
            Return Convert.ToInt32(dt.Rows(0)("n"), CultureInfo.InvariantCulture)
        Catch
            ' Exceptions are rethrown unchanged to the caller.
            Throw
        End Try
    End Function

End Module
