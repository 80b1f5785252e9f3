' Builds and runs the read-only MySQL queries behind the END remittance dashboard for one asunto.
' Each public loader first validates the filter, then assembles SQL text from shared fragments:
' the per-remittance characteristics pivot, the per-(remittance, END) aggregate subquery, and the
' union-based join and condition pieces. Every query is then executed through
' EjecutarConsultaRemesas, which binds only the two date parameters. All other criteria are
' written into the SQL as escaped literals or invariant-formatted numbers. HayFiltrosUnion and
' DescribirFiltrosAplicados read the same general-filter fields, so the summary's row pruning and
' the on-screen description stay consistent.
Imports System.Text
Imports MySqlConnector

''' <summary>
''' Consultas del dashboard de remesas END (<c>gstpr_wm_end_remesas</c>) por asunto
''' con características 86 (laboratorio), 87 (fecha) y 93 (END de la remesa).
''' Los filtros vía uniones reutilizan <see cref="PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas"/>
''' y las zonas Campo/Taller de <see cref="ResumenProyectoConsultas"/>.
''' </summary>
Public Module PorcentajeEndRemesasDashboardConsultas

    ''' <summary>Timeout de comando MySQL (segundos) para consultas del dashboard de remesas.</summary>
    Private Const TimeoutConsultaRemesasSeg As Integer = 120

    ''' <summary>Identificador de modo de desglose: requeridos.</summary>
    Public Const DesgloseRequeridos As String = "req"
    ''' <summary>Identificador de modo de desglose: requeridos con informe.</summary>
    Public Const DesgloseConInforme As String = "con"
    ''' <summary>Identificador de modo de desglose: requeridos pendientes de informe.</summary>
    Public Const DesglosePendInforme As String = "pend"

    ''' <summary>
    ''' Parámetros de filtrado. <see cref="FiltroGeneral"/> debe traer al menos el asunto;
    ''' cada campo extra activa su condición por vía uniones. <see cref="FechaDesde"/> /
    ''' <see cref="FechaHasta"/> acotan la fecha de remesa.
    ''' </summary>
    Public NotInheritable Class FiltroRemesasDashboard
        ''' <summary>Filtro general (asunto + criterios vía uniones).</summary>
        Public Property FiltroGeneral As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        ''' <summary>Rango "Desde" de fecha de remesa.</summary>
        Public Property FechaDesde As Date
        ''' <summary>Rango "Hasta" de fecha de remesa.</summary>
        Public Property FechaHasta As Date
        ''' <summary>Foco opcional en una remesa (detalle); 0 = todas.</summary>
        Public Property IdEndRemesa As Integer
        ''' <summary>Atajo de General: <c>"1"</c>=solo remesas marcadas (general),
        ''' <c>"0"</c>=laboratorio, cualquier otro valor (<c>""</c>, <c>Nothing</c>)=todas.</summary>
        Public Property ModoGeneral As String = ""
    End Class

    ''' <summary>
    ''' Resumen por remesa END: código de remesa, tipo (marcada/laboratorio),
    ''' END, fecha, laboratorio, nº de uniones, requeridos y cumplimiento.
    ''' </summary>
    Public Function CargarResumenRemesas(filtro As FiltroRemesasDashboard) As DataTable
        ' Validation runs before any SQL is built, so a missing asunto or a reversed date range
        ' raises ArgumentException instead of producing an empty or invalid query.
        Dim f = ValidarFiltro(filtro)
        ' The asunto id is written into the SQL as a literal, and invariant formatting keeps it as
        ' plain digits with no culture-specific group separators.
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The agg subquery is LEFT JOINed, so a remittance with no matching unions still appears,
        ' with null aggregates shown as zero counts. When any union criterion is active, this
        ' condition drops those remittances, so the summary lists only the ones reached by the
        ' filters.
        Dim condVia = If(HayFiltrosUnion(f), "  AND agg.id_end_remesa IS NOT NULL" & vbLf, "")
        ' For cod_end, the END stored as a characteristic wins. Otherwise the aggregate decides:
        ' one END row gives that END's code, and several give 'MIXTO'. For example, two END rows
        ' with 5 and 3 uniones give n_tipos_end 2 and 'MIXTO'. cod_end_unico is taken from rn = 1,
        ' which is the END with the most uniones, with ties broken by code. The date falls back to
        ' the creation date, and the same expression drives both the range filter and the
        ' ordering.
        Return EjecutarConsultaRemesas(
$"
SELECT
  rem.id_end_remesa,
  CONVERT(rem.cod_end_remesa USING latin1) AS cod_end_remesa,
  {SqlExprTipoRemesa("rem")} AS tipo_remesa,
  CASE
    WHEN car.id_end_remesa_car IS NOT NULL AND car.id_end_remesa_car > 0
      THEN (SELECT CONVERT(en0.cod_end USING latin1) FROM gstpr_wm_end en0 WHERE en0.id_end = car.id_end_remesa_car LIMIT 1)
    WHEN agg.n_tipos_end = 1 THEN agg.cod_end_unico
    WHEN agg.n_tipos_end > 1 THEN 'MIXTO'
    ELSE NULL
  END AS cod_end,
  COALESCE(car.fecha_remesa, CAST(rem.f_crear AS DATE)) AS fecha_remesa,
  COALESCE(
    NULLIF(TRIM(lab.abreviatura), ''),
    NULLIF(TRIM(lab.laboratorio), ''),
    NULLIF(TRIM(car.laboratorio_txt), '')
  ) AS laboratorio,
  IFNULL(agg.cuenta_uniones, 0) AS cuenta_uniones,
  IFNULL(agg.cuenta_requeridos, 0) AS cuenta_requeridos,
  IFNULL(agg.cuenta_con_informe, 0) AS con_informe,
  IFNULL(agg.cuenta_pend_informe, 0) AS pend_informe,
  IFNULL(agg.n_tipos_end, 0) AS n_tipos_end,
  rem.f_crear AS f_crear_remesa
FROM gstpr_wm_end_remesas rem
{SqlJoinCaracteristicasRemesa(idAsunto)}
LEFT JOIN (
  SELECT
    u2.id_end_remesa,
    SUM(u2.cuenta_uniones) AS cuenta_uniones,
    SUM(u2.cuenta_requeridos) AS cuenta_requeridos,
    SUM(u2.cuenta_con_informe) AS cuenta_con_informe,
    SUM(u2.cuenta_pend_informe) AS cuenta_pend_informe,
    COUNT(*) AS n_tipos_end,
    MAX(CASE WHEN u2.rn = 1 THEN u2.cod_end END) AS cod_end_unico
  FROM (
    SELECT ru.*,
           ROW_NUMBER() OVER (PARTITION BY ru.id_end_remesa ORDER BY ru.cuenta_uniones DESC, ru.cod_end) AS rn
    FROM ({SqlDerivadaRemesaUnion(f)}) ru
  ) u2
  GROUP BY u2.id_end_remesa
) agg ON agg.id_end_remesa = rem.id_end_remesa
LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = car.id_laboratorio
WHERE rem.f_eliminar IS NULL AND rem.id_asunto = {idAsunto}
  AND COALESCE(car.fecha_remesa, CAST(rem.f_crear AS DATE)) BETWEEN @fecha_desde AND @fecha_hasta{SqlCondIsGeneral(filtro.ModoGeneral, "rem")}
{condVia}ORDER BY fecha_remesa DESC, cod_end_remesa DESC",
            filtro)
    End Function

    ''' <summary>
    ''' Detalle por remesa: una fila por (remesa, END). Con foco en una remesa
    ''' solo se devuelven las filas de esa remesa.
    ''' </summary>
    Public Function CargarDetalleRemesasPorEnd(filtro As FiltroRemesasDashboard) As DataTable
        Dim f = ValidarFiltro(filtro)
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Stays empty unless a remittance is in focus. It is interpolated just before ORDER BY, so
        ' it carries its own leading indentation and trailing newline to keep the SQL valid in
        ' both cases.
        Dim condRemesa As String = ""
        ' Zero or a negative id means no focus, so every remittance in range is returned.
        If filtro.IdEndRemesa > 0 Then
            condRemesa = "  AND ru.id_end_remesa = " & filtro.IdEndRemesa.ToString(Globalization.CultureInfo.InvariantCulture) & vbLf
        End If
        ' Here the aggregate is the driving table, joined INNER to the remittances. A remittance
        ' with no requerido rows surviving the union filters therefore never appears, unlike in
        ' the summary. Deleted remittances and the asunto restriction are handled inside the
        ' derived subquery.
        Return EjecutarConsultaRemesas(
$"
SELECT
  ru.id_end_remesa,
  CONVERT(rem.cod_end_remesa USING latin1) AS cod_end_remesa,
  {SqlExprTipoRemesa("rem")} AS tipo_remesa,
  COALESCE(car.fecha_remesa, CAST(rem.f_crear AS DATE)) AS fecha_remesa,
  COALESCE(
    NULLIF(TRIM(lab.abreviatura), ''),
    NULLIF(TRIM(lab.laboratorio), ''),
    NULLIF(TRIM(car.laboratorio_txt), '')
  ) AS laboratorio,
  ru.cod_end,
  ru.cuenta_uniones,
  ru.cuenta_requeridos,
  ru.cuenta_con_informe AS con_informe,
  ru.cuenta_pend_informe AS pend_informe
FROM ({SqlDerivadaRemesaUnion(f)}) ru
INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ru.id_end_remesa
{SqlJoinCaracteristicasRemesa(idAsunto)}
LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = car.id_laboratorio
WHERE COALESCE(car.fecha_remesa, CAST(rem.f_crear AS DATE)) BETWEEN @fecha_desde AND @fecha_hasta{SqlCondIsGeneral(filtro.ModoGeneral, "rem")}
{condRemesa}ORDER BY fecha_remesa DESC, cod_end_remesa DESC, ru.cod_end",
            filtro)
    End Function

    ''' <summary>
    ''' Totales por END en el rango (y filtros): remesas, uniones, uniones en remesas
    ''' generales (General) y en remesas de laboratorio, remesas por tipo, requeridos
    ''' y cumplimiento.
    ''' </summary>
    Public Function CargarTotalesPorEnd(filtro As FiltroRemesasDashboard) As DataTable
        Dim f = ValidarFiltro(filtro)
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Rows are grouped by END code across all remittances in range. Because the derived table
        ' has one row per (remittance, END), the DISTINCT remittance count counts each remittance
        ' once per END. A remittance that matches neither type predicate adds to uniones but to
        ' neither the general nor the laboratory split.
        Return EjecutarConsultaRemesas(
$"
SELECT
  ru.cod_end,
  COUNT(DISTINCT ru.id_end_remesa) AS remesas,
  SUM(ru.cuenta_uniones) AS uniones,
  SUM(CASE WHEN {PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada("rem")} THEN ru.cuenta_uniones ELSE 0 END) AS uniones_general,
  SUM(CASE WHEN {PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem")} THEN ru.cuenta_uniones ELSE 0 END) AS uniones_laboratorio,
  COUNT(DISTINCT CASE WHEN {PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada("rem")} THEN ru.id_end_remesa END) AS remesas_general,
  COUNT(DISTINCT CASE WHEN {PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem")} THEN ru.id_end_remesa END) AS remesas_laboratorio,
  SUM(ru.cuenta_requeridos) AS ensayos_requeridos,
  SUM(ru.cuenta_con_informe) AS con_informe,
  SUM(ru.cuenta_pend_informe) AS pend_informe
FROM ({SqlDerivadaRemesaUnion(f)}) ru
INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ru.id_end_remesa
{SqlJoinCaracteristicasRemesa(idAsunto)}
WHERE COALESCE(car.fecha_remesa, CAST(rem.f_crear AS DATE)) BETWEEN @fecha_desde AND @fecha_hasta{SqlCondIsGeneral(filtro.ModoGeneral, "rem")}
GROUP BY ru.cod_end
ORDER BY uniones DESC, ru.cod_end",
            filtro)
    End Function

    ''' <summary>
    ''' Desglose de remesas en requeridos: una fila por (remesa, requerido) con la
    ''' unión, el END, el estado del informe, el informe vinculado más reciente
    ''' (si lo hubiera), la fecha de informe y la fecha OK/N/A.
    ''' <see cref="DesgloseConInforme"/> filtra los requeridos que cumplen
    ''' <c>SqlExprConInformeRq</c>; <see cref="DesglosePendInforme"/> su negación.
    ''' </summary>
    Public Function CargarDesgloseRemesas(filtro As FiltroRemesasDashboard,
                                          modoDesglose As String,
                                          idEndRemesa As Integer,
                                          codEndDesglose As String) As DataTable
        Dim f = ValidarFiltro(filtro)
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The same compliance expression is used as-is for "con" and negated for "pend", so the
        ' two modes split the requeridos between them.
        Dim conInfo As String = SqlExprConInformeRq()
        Dim filtroSql As New StringBuilder()
        ' The remittance and END restrictions are appended to the inner query's WHERE, before
        ' grouping, so they also narrow the rows used for the state and report columns.
        If idEndRemesa > 0 Then filtroSql.Append(vbLf & "  AND ri.id_end_remesa = " & idEndRemesa.ToString(Globalization.CultureInfo.InvariantCulture))
        If Not String.IsNullOrWhiteSpace(codEndDesglose) Then
            filtroSql.Append(vbLf & "  AND en.cod_end = " & SqlLitRemesas(codEndDesglose.Trim()))
        End If
        ' The mode is trimmed and compared in lower case. "req", an empty value or any unknown
        ' value adds no compliance condition, so every requerido is returned.
        Select Case (If(modoDesglose, "")).Trim().ToLowerInvariant()
            Case DesgloseConInforme
                filtroSql.Append(vbLf & "  AND " & conInfo)
            Case DesglosePendInforme
                filtroSql.Append(vbLf & "  AND NOT " & conInfo)
        End Select
        ' The inner query yields one row per (remittance, requerido) through its GROUP BY. The
        ' date range is applied in the outer query on the computed fecha_remesa. estado_informe is
        ' decided in CASE order: liberado first, then a linked and not rejected report, rejected,
        ' OK, N/A, and otherwise pending. cod_informe and fecha_informe both come from the link
        ' with the highest id_end_requerido_r_i.
        Return EjecutarConsultaRemesas(
$"
SELECT
  ru.id_end_remesa,
  ru.id_union,
  ru.cod_end_remesa,
  ru.tipo_remesa,
  ru.fecha_remesa,
  ru.cod_isometrico,
  ru.cod_union,
  ru.cod_end,
  ru.estado_informe,
  ru.cod_informe,
  ru.fecha_informe,
  ru.fecha_ok
FROM (
  SELECT
    ri.id_end_remesa,
    rq.id_union,
    rq.id_end_requerido,
    CONVERT(rem2.cod_end_remesa USING latin1) AS cod_end_remesa,
    {SqlExprTipoRemesa("rem2")} AS tipo_remesa,
    COALESCE(car.fecha_remesa, CAST(rem2.f_crear AS DATE)) AS fecha_remesa,
    CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico,
    CONVERT(u.cod_union USING latin1) AS cod_union,
    CONVERT(en.cod_end USING latin1) AS cod_end,
    CASE
      WHEN IFNULL(rq.liberado, 0) = 1 THEN 'Liberado'
      WHEN {SqlExprInformeVinculadoRq()} AND NOT {SqlExprInformeRechazadoRq()} THEN 'Con informe'
      WHEN {SqlExprInformeRechazadoRq()} THEN 'Informe rechazado'
      WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN 'OK sin informe'
      WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN 'N/A'
      ELSE 'Pendiente informe'
    END AS estado_informe,
    (SELECT CONVERT(inf.cod_end_informe USING latin1) FROM gstpr_wm_end_requeridos_r_i ri_c
       INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri_c.id_end_informe AND inf.f_eliminar IS NULL
       WHERE ri_c.f_eliminar IS NULL AND ri_c.id_end_requerido = rq.id_end_requerido
         AND ri_c.id_end_informe IS NOT NULL
       ORDER BY ri_c.id_end_requerido_r_i DESC LIMIT 1) AS cod_informe,
    (SELECT CAST(inf2.f_crear AS DATE) FROM gstpr_wm_end_requeridos_r_i ri_f
       INNER JOIN gstpr_wm_end_informes inf2 ON inf2.id_end_informe = ri_f.id_end_informe AND inf2.f_eliminar IS NULL
       WHERE ri_f.f_eliminar IS NULL AND ri_f.id_end_requerido = rq.id_end_requerido
         AND ri_f.id_end_informe IS NOT NULL
       ORDER BY ri_f.id_end_requerido_r_i DESC LIMIT 1) AS fecha_informe,
    CASE
      WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN CAST(rq.v_b_ok AS DATE)
      WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN CAST(rq.n_a AS DATE)
      ELSE NULL
    END AS fecha_ok
  FROM gstpr_wm_end_remesas rem2
  INNER JOIN gstpr_wm_end_requeridos_r_i ri
    ON ri.id_end_remesa = rem2.id_end_remesa AND ri.f_eliminar IS NULL
  INNER JOIN gstpr_wm_end_requeridos rq
    ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL
  INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {idAsunto}{SqlJoinsFiltroUnion(f)}
  {SqlJoinCaracteristicasRemesaAlias(idAsunto, "rem2")}
  WHERE rem2.f_eliminar IS NULL AND rem2.id_asunto = {idAsunto}{SqlCondFiltroUnion(f)}{SqlCondIsGeneral(filtro.ModoGeneral, "rem2")}{filtroSql.ToString()}
  GROUP BY ri.id_end_remesa, rq.id_end_requerido
) ru
WHERE ru.fecha_remesa BETWEEN @fecha_desde AND @fecha_hasta
ORDER BY ru.fecha_remesa DESC, ru.cod_end_remesa DESC, ru.cod_isometrico, ru.cod_union, ru.cod_end",
            filtro)
    End Function

    ''' <summary>Texto legible de los filtros aplicados (filas del filtro general + unión).</summary>
    Public Function DescribirFiltrosAplicados(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' A null filter is described as an empty string rather than the "no filters" sentence.
        If f Is Nothing Then Return ""
        Dim partes As New List(Of String)
        ' Labels are added in a fixed order. Only isometric, END, specification, union type, zone
        ' and diameter show their value; the others appear as bare labels.
        If f.IdContratoUnidad > 0 Then partes.Add("unidad")
        If f.IdCircuito > 0 OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) Then partes.Add("circuito")
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then partes.Add("línea")
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then partes.Add("isométrico " & f.CodIsometrico.Trim())
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then partes.Add("técnico")
        If Not String.IsNullOrWhiteSpace(f.CampoTaller) Then
            ' Any non-empty value other than C (compared case-insensitively) is described as
            ' taller.
            partes.Add(If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), "campo", "taller"))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then partes.Add("END " & f.CodEnd.Trim())
        If Not String.IsNullOrWhiteSpace(f.CodEspecificacion) Then partes.Add("esp. " & f.CodEspecificacion.Trim())
        If Not String.IsNullOrWhiteSpace(f.CodTipoUnion) Then partes.Add("TU " & f.CodTipoUnion.Trim())
        If Not String.IsNullOrWhiteSpace(f.CodZona) Then partes.Add("zona " & f.CodZona.Trim())
        If Not String.IsNullOrWhiteSpace(f.CodDiametro) Then partes.Add("Ø " & f.CodDiametro.Trim())
        ' Reached when no union criterion is set. The asunto alone does not count as a filter.
        If partes.Count = 0 Then Return "Sin filtros generales: todas las remesas del asunto en el rango."
        Return "Filtros vía uniones de la remesa: " & String.Join(", ", partes) & "."
    End Function

    ''' <summary>True si el filtro incluye algún criterio por vía uniones.</summary>
    Public Function HayFiltrosUnion(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As Boolean
        ' A null filter means no union criteria. IdAsunto is deliberately not checked, because
        ' every valid filter has one.
        If f Is Nothing Then Return False
        ' Checks exactly the fields DescribirFiltrosAplicados lists, so the summary prunes rows
        ' exactly when the description reports filters.
        Return f.IdContratoUnidad > 0 OrElse f.IdCircuito > 0 OrElse
               Not String.IsNullOrWhiteSpace(f.CodCircuito) OrElse Not String.IsNullOrWhiteSpace(f.CodLinea) OrElse
               Not String.IsNullOrWhiteSpace(f.CodIsometrico) OrElse Not String.IsNullOrWhiteSpace(f.NombreTecnico) OrElse
               Not String.IsNullOrWhiteSpace(f.CampoTaller) OrElse Not String.IsNullOrWhiteSpace(f.CodEnd) OrElse
               Not String.IsNullOrWhiteSpace(f.CodEspecificacion) OrElse Not String.IsNullOrWhiteSpace(f.CodTipoUnion) OrElse
               Not String.IsNullOrWhiteSpace(f.CodZona) OrElse Not String.IsNullOrWhiteSpace(f.CodDiametro)
    End Function

    ' ===== Privados =====

    Private Function ValidarFiltro(filtro As FiltroRemesasDashboard) As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        ' A null wrapper, a null general filter or a non-positive asunto all fail the same way,
        ' since every query needs the asunto literal.
        If filtro Is Nothing OrElse filtro.FiltroGeneral Is Nothing OrElse filtro.FiltroGeneral.IdAsunto <= 0 Then
            Throw New ArgumentException("Filtro de remesas sin asunto válido.", "filtro")
        End If
        ' Equal dates are accepted and select a single day, because the queries use an inclusive
        ' BETWEEN.
        If filtro.FechaDesde > filtro.FechaHasta Then
            Throw New ArgumentException("Rango de fechas de remesa invertido (desde > hasta).", "filtro")
        End If
        Return filtro.FiltroGeneral
    End Function

    ' Resumen de características 86/87/93 de la remesa: una fila por remesa con el
    ' valor activo (último id). Alias "rem" por defecto.
    Private Function SqlJoinCaracteristicasRemesa(idAsuntoLit As String) As String
        ' Used by the summary, detail and totals queries, which all alias the remittance table as
        ' rem.
        Return SqlJoinCaracteristicasRemesaAlias(idAsuntoLit, "rem")
    End Function

    Private Function SqlJoinCaracteristicasRemesaAlias(idAsuntoLit As String, aliasRem As String) As String
        ' For each (remittance, characteristic), the inner mx query keeps the non-deleted row with
        ' the highest id, limited to the asunto's live remittances. The outer MAX(CASE) then
        ' pivots those rows into one row per remittance, and since only one row per characteristic
        ' survives, MAX simply returns that value. A date text that does not parse as
        ' year-month-day gives NULL, so callers fall back to the creation date. Because the join
        ' is LEFT, remittances with no characteristics keep null car columns.
        Return "LEFT JOIN (" & vbCrLf &
               "  SELECT dc0.id_end_remesa," & vbCrLf &
               "    MAX(CASE WHEN dc0.id_caracteristica = 86 THEN dc0.id_valor END) AS id_laboratorio," & vbCrLf &
               "    MAX(CASE WHEN dc0.id_caracteristica = 86 THEN NULLIF(TRIM(dc0.valor), '') END) AS laboratorio_txt," & vbCrLf &
               "    MAX(CASE WHEN dc0.id_caracteristica = 87 AND NULLIF(TRIM(dc0.valor), '') IS NOT NULL" & vbCrLf &
               "      THEN CAST(STR_TO_DATE(TRIM(dc0.valor), '%Y-%m-%d') AS DATE) END) AS fecha_remesa," & vbCrLf &
               "    MAX(CASE WHEN dc0.id_caracteristica = 93 THEN dc0.id_valor END) AS id_end_remesa_car" & vbCrLf &
               "  FROM gstpr_wm_datos_caracteristicas_end_remesa dc0" & vbCrLf &
               "  INNER JOIN (" & vbCrLf &
               "    SELECT dcx.id_end_remesa, dcx.id_caracteristica, MAX(dcx.id_datos_caracteristicas_end_remesa) AS id_max" & vbCrLf &
               "    FROM gstpr_wm_datos_caracteristicas_end_remesa dcx" & vbCrLf &
               "    INNER JOIN gstpr_wm_end_remesas rem0" & vbCrLf &
               "      ON rem0.id_end_remesa = dcx.id_end_remesa AND rem0.f_eliminar IS NULL AND rem0.id_asunto = " & idAsuntoLit & vbCrLf &
               "    WHERE dcx.f_eliminar IS NULL AND dcx.id_caracteristica IN (86, 87, 93)" & vbCrLf &
               "    GROUP BY dcx.id_end_remesa, dcx.id_caracteristica" & vbCrLf &
               "  ) mx ON mx.id_max = dc0.id_datos_caracteristicas_end_remesa" & vbCrLf &
               "  WHERE dc0.f_eliminar IS NULL" & vbCrLf &
               "  GROUP BY dc0.id_end_remesa" & vbCrLf &
               ") car ON car.id_end_remesa = " & aliasRem & ".id_end_remesa"
    End Function

    ' Joins/condiciones por vía uniones, derivados del filtro.
    Private Function SqlJoinsFiltroUnion(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' Each call rebuilds every fragment, so the Campo/Taller zone lookups run again for each
        ' call.
        Return SqlPartesFiltroUnion(f).Joins
    End Function

    Private Function SqlCondFiltroUnion(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' The condition text starts with a newline and AND, so it can be appended directly after
        ' an existing WHERE predicate.
        Return SqlPartesFiltroUnion(f).Condiciones
    End Function

    ' Subconsulta derivada: una fila por (remesa, END) con uniones, requeridos y
    ' cumplimiento, reutilizada por resumen, detalle y totales.
    Private Function SqlDerivadaRemesaUnion(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The fragments refer to the aliases i, u and en, which are defined in the query text
        ' below.
        Dim vias = SqlPartesFiltroUnion(f)
        ' The result is one row per (remittance, END) with distinct counts. For example,
        ' requeridos A (union 10, liberado) and B (union 10, pending) on the same END give
        ' cuenta_uniones 1, cuenta_requeridos 2, con 1 and pend 1. The INNER joins drop requeridos
        ' whose union is deleted or annulled, or whose isometric is deleted or belongs to another
        ' asunto.
        Return "
    SELECT ri.id_end_remesa, rq.id_end, CONVERT(en.cod_end USING latin1) AS cod_end,
           COUNT(DISTINCT rq.id_union) AS cuenta_uniones,
           COUNT(DISTINCT rq.id_end_requerido) AS cuenta_requeridos,
           COUNT(DISTINCT CASE WHEN " & SqlExprConInformeRq() & " THEN rq.id_end_requerido END) AS cuenta_con_informe,
           COUNT(DISTINCT CASE WHEN NOT " & SqlExprConInformeRq() & " THEN rq.id_end_requerido END) AS cuenta_pend_informe
    FROM gstpr_wm_end_remesas rem2
    INNER JOIN gstpr_wm_end_requeridos_r_i ri
      ON ri.id_end_remesa = rem2.id_end_remesa AND ri.f_eliminar IS NULL
    INNER JOIN gstpr_wm_end_requeridos rq
      ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL
    INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
    INNER JOIN gstpr_wm_uniones u
      ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsunto & vias.Joins & "
    WHERE rem2.f_eliminar IS NULL AND rem2.id_asunto = " & idAsunto & vias.Condiciones & "
    GROUP BY ri.id_end_remesa, rq.id_end, en.cod_end"
    End Function

    ''' <summary>
    ''' Joins and conditions are kept apart because the joins must go into the FROM clause right
    ''' after the isometric join, while the conditions go into the WHERE clause.
    ''' </summary>
    Private Structure PartesFiltroUnion
        Public Joins As String
        Public Condiciones As String
    End Structure

    ''' <summary>
    ''' Every criterion is optional; each active one adds an AND condition, and only criteria that
    ''' need extra tables add joins. Callers must define the aliases i, u and en in their query.
    ''' </summary>
    Private Function SqlPartesFiltroUnion(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As PartesFiltroUnion
        Dim idAsunto As String = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim joins As New StringBuilder()
        Dim conds As New StringBuilder()
        ' All four criteria read the union characteristics table g, which is joined once whenever
        ' any of them is set.
        Dim necesitaTu As Boolean = Not String.IsNullOrWhiteSpace(f.CodEspecificacion) OrElse
            Not String.IsNullOrWhiteSpace(f.CodTipoUnion) OrElse Not String.IsNullOrWhiteSpace(f.CodZona) OrElse
            Not String.IsNullOrWhiteSpace(f.CodDiametro)
        ' Numeric ids are inlined in invariant format, and zero or negative values mean the
        ' criterion is off.
        If f.IdContratoUnidad > 0 Then
            conds.Append(vbLf & "      AND i.id_contrato_unidad = " & f.IdContratoUnidad.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            ' The isometric code is matched as a substring. Spaces become underscores in both the
            ' filter value and the column, so a space in one lines up with a space or an
            ' underscore in the other.
            Dim iso = f.CodIsometrico.Trim().Replace("\", "\\\\").Replace("'", "''").Replace(" "c, "_"c)
            conds.Append(vbLf & "      AND REPLACE(i.cod_isometrico, ' ', '_') LIKE '%" & iso & "%'")
        End If
        If f.IdCircuito > 0 Then
            conds.Append(vbLf & "      AND u.id_circuito = " & f.IdCircuito.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        ' The circuit table is LEFT JOINed, but the equality in WHERE removes unions without a
        ' matching circuit, so the join acts as an inner join.
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            joins.Append(vbLf & "    LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL")
            conds.Append(vbLf & "      AND ct.cod_circuito = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodCircuito.Trim()))
        End If
        ' The line is reached through the isometric's general characteristics. As with the
        ' circuit, the WHERE equality removes isometrics that have no line.
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            joins.Append(vbLf & "    LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi" & vbLf &
                "      ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL" & vbLf &
                "    LEFT JOIN gstpr_iso_linea lin ON lin.id_linea = gi.linea AND lin.f_eliminar IS NULL")
            conds.Append(vbLf & "      AND lin.linea = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim()))
        End If
        ' Keeps only isometrics whose contract unit has an active technician assignment with this
        ' name that is valid today. A null start or end date leaves that side of the range open.
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            conds.Append(vbLf & "      AND EXISTS (SELECT 1 FROM DodoM_asunto_pe_zona_tecnico zt_f" & vbLf &
                "        WHERE zt_f.id_asunto = " & idAsunto & " AND zt_f.id_contrato_unidad = i.id_contrato_unidad AND zt_f.activo = 1" & vbLf &
                "          AND (zt_f.f_fin IS NULL OR zt_f.f_fin >= CURDATE())" & vbLf &
                "          AND (zt_f.f_inicio IS NULL OR zt_f.f_inicio <= CURDATE())" & vbLf &
                "          AND zt_f.nombre_tecnico = " & SqlLitRemesas(f.NombreTecnico.Trim()) & ")")
        End If
        ' Always appended; it returns an empty string when Campo/Taller is inactive or cannot be
        ' resolved.
        conds.Append(SqlCondCampoTaller(f))
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            conds.Append(vbLf & "      AND en.cod_end = " & SqlLitRemesas(f.CodEnd.Trim()))
        End If
        ' These joins are LEFT, but each criterion's WHERE equality on the joined table rejects
        ' rows without a match.
        If necesitaTu Then
            joins.Append(vbLf & "    LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbLf &
                "      ON g.id_union = u.id_union AND g.f_eliminar IS NULL")
            If Not String.IsNullOrWhiteSpace(f.CodEspecificacion) Then
                joins.Append(vbLf & "    LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
                conds.Append(vbLf & "      AND esp.cod_especificacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEspecificacion.Trim()))
            End If
            If Not String.IsNullOrWhiteSpace(f.CodTipoUnion) Then
                ' The join only matches union types flagged as counting welds or supports, so no
                ' other type can satisfy the union-type criterion.
                joins.Append(vbLf & "    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)")
                conds.Append(vbLf & "      AND tu.tipo_union = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodTipoUnion.Trim()))
            End If
            If Not String.IsNullOrWhiteSpace(f.CodZona) Then
                joins.Append(vbLf & "    LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
                conds.Append(vbLf & "      AND ub.cod_ubicacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodZona.Trim()))
            End If
            If Not String.IsNullOrWhiteSpace(f.CodDiametro) Then
                joins.Append(vbLf & "    LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro")
                conds.Append(vbLf & "      AND dia.diametro_pulgadas = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodDiametro.Trim()))
            End If
        End If
        ' Both strings are empty when no criterion is set, which leaves the callers' SQL
        ' unchanged.
        Return New PartesFiltroUnion() With {.Joins = joins.ToString(), .Condiciones = conds.ToString()}
    End Function

    ' Condición Campo/Taller vía zona de trabajo de la unión (zonas del asunto).
    ' Sin el filtro activo no añade nada.
    Private Function SqlCondCampoTaller(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' Only C or T, compared case-insensitively, activate the filter; any other value adds
        ' nothing.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""
        ' This database lookup runs while the SQL is being built. CodZona1 is used for campo and
        ' CodZona2 for taller.
        Dim zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim codZona As String = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), zonas.CodZona1, zonas.CodZona2)
        codZona = If(codZona, "").Trim()
        ' When the asunto has no zone code for that side, no condition is added and the criterion
        ' has no effect on the rows.
        If String.IsNullOrWhiteSpace(codZona) Then Return ""
        Dim condTu As String = ""
        ' A positive group id also limits the match to ubicaciones of that group.
        Dim idGrupoTu = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        If idGrupoTu.HasValue AndAlso idGrupoTu.Value > 0 Then
            condTu = " AND ub_ct.id_grupo_tu = " & idGrupoTu.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        ' The zone code is compared trimmed and in upper case, so differences in case or
        ' surrounding spaces do not prevent a match.
        Return vbLf & "      AND EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g_ct" & vbLf &
            "        INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo" & vbLf &
            "        WHERE g_ct.id_union = u.id_union AND g_ct.f_eliminar IS NULL" & condTu & vbLf &
            "          AND UPPER(TRIM(ub_ct.cod_ubicacion)) = UPPER(" & SqlLitRemesas(codZona) & "))"
    End Function

    ' --- Expresiones de cumplimiento por requerido ---

    Private Function SqlExprInformeVinculadoRq() As String
        ' True when the requerido has at least one non-deleted link that points to a report.
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_i WHERE ri_i.f_eliminar IS NULL AND ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.id_end_informe IS NOT NULL)"
    End Function

    Private Function SqlExprInformeRechazadoRq() As String
        ' True only for a requerido that is not liberado and has a non-deleted sector tied to a
        ' link with a result other than 1.
        Return "(IFNULL(rq.liberado, 0) = 0 AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc_e WHERE sc_e.id_end_requerido = rq.id_end_requerido AND sc_e.f_eliminar IS NULL AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1))"
    End Function

    Private Function SqlExprOkSinInformeRq() As String
        ' A date counts as set only when it is non-null and its year is above 1, so zero-style
        ' dates are treated as unset.
        Return "((rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1) OR (rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1))"
    End Function

    Private Function SqlExprConInformeRq() As String
        ' Compliance means liberado, or linked and not rejected, or an OK or N/A date. For
        ' example, a linked report with a rejected sector and no OK or N/A date gives false and is
        ' counted as pending.
        Return "(IFNULL(rq.liberado, 0) = 1 OR (" & SqlExprInformeVinculadoRq() & " AND NOT " & SqlExprInformeRechazadoRq() & ") OR " & SqlExprOkSinInformeRq() & ")"
    End Function

    ' Etiqueta del tipo de remesa: "Marcadas (general)" para las remesas marcadas,
    ' "En laboratorio" para el resto.
    Private Function SqlExprTipoRemesa(Optional aliasRem As String = "rem") As String
        ' The labels go through SqlLiteralLatin1, and any remittance that fails the marked
        ' predicate is labeled as laboratory.
        Return "CASE WHEN " & PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada(aliasRem) & " THEN " & importacion_datos_cliente.SqlLiteralLatin1("Marcadas (general)") & " ELSE " & importacion_datos_cliente.SqlLiteralLatin1("En laboratorio") & " END"
    End Function

    ' Filtro del atajo de General sobre el tipo de remesa (aliasRem: alias de
    ' gstpr_wm_end_remesas en la consulta correspondiente).
    Private Function SqlCondIsGeneral(modoGeneral As String, aliasRem As String) As String
        ' "1" keeps only marked remittances, "0" keeps only laboratory ones, and any other value,
        ' including Nothing, adds no condition. The value is trimmed first.
        Select Case (If(modoGeneral, "")).Trim()
            Case "1" : Return vbLf & "  AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaSoloMarcada(aliasRem)
            Case "0" : Return vbLf & "  AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio(aliasRem)
            Case Else : Return ""
        End Select
    End Function

    ' Literal SQL con escape de barra invertida y comilla simple.
    Private Function SqlLitRemesas(valor As String) As String
        ' Nothing becomes an empty literal. Backslashes and single quotes are doubled, so a'b
        ' becomes 'a''b'.
        Return "'" & If(valor, "").Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    Private Function EjecutarConsultaRemesas(sql As String, filtro As FiltroRemesasDashboard) As DataTable
        Dim dt As New DataTable()
        ' A new connection object is created for each query and is always closed in Finally.
        Dim objBD As New Conexion(Nothing)
        Try
            ' Auto-close is suspended so the connection stays open for the whole fill; Finally
            ' resumes it before closing.
            objBD.SuspenderAutoCierreConexion()
            If Not objBD.IsOpen() Then objBD.AbrirConexion(False)
            ' A connection that is still not open raises an error that includes the last open
            ' failure when one is recorded.
            If objBD.conexion Is Nothing OrElse Not objBD.IsOpen() Then
                Dim motivo As String = If(objBD.UltimoFalloAbrirConexion, "").Trim()
                Throw New InvalidOperationException(If(motivo <> "", "No se pudo abrir la conexión MySQL: " & motivo, "No se pudo abrir la conexión MySQL."))
            End If
            Using comando As New MySqlConnector.MySqlCommand(sql, objBD.conexion)
                comando.CommandTimeout = TimeoutConsultaRemesasSeg
                ' Both date parameters are bound on every call, and every query above refers to
                ' both. Dropping the time part makes BETWEEN cover whole days on DATE values.
                comando.Parameters.AddWithValue("@fecha_desde", filtro.FechaDesde.Date)
                comando.Parameters.AddWithValue("@fecha_hasta", filtro.FechaHasta.Date)
                Using da As New MySqlConnector.MySqlDataAdapter(comando)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            ' Every failure, including the connection error above, is rethrown as
            ' InvalidOperationException with the original as inner exception.
            Throw New InvalidOperationException("Error en consulta remesas END: " & ex.Message, ex)
        Finally
            objBD.ReanudarAutoCierreConexion()
            objBD.CerrarConexion()
        End Try
        Return dt
    End Function

End Module
