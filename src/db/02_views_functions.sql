-- JalnoVio: vistas y funciones de la base de datos intranet (MariaDB 10.11).
-- Escritas a partir de lo que seleccionan y esperan sus llamadores.

-- ---------------------------------------------------------------------------
-- Funciones de porcentaje END (PorcentajeEndLiberacionConsultas.ReglasUtRxUnion:
-- EndRequeridosTeoricos / TamanoBloqueEndPct, .7: UsaBatchMuestreo).
-- ---------------------------------------------------------------------------
DROP FUNCTION IF EXISTS fn_pe_usa_batch;
DROP FUNCTION IF EXISTS fn_pe_tamano_bloque;
DROP FUNCTION IF EXISTS fn_pe_end_requeridos;
DROP FUNCTION IF EXISTS fn_modo_circuito_asunto;

DELIMITER $$

-- 1 si el porcentaje muestrea por batch (estrictamente entre 0 y 100), si no 0.
CREATE FUNCTION fn_pe_usa_batch(p_porcentaje DECIMAL(18,4)) RETURNS TINYINT
    DETERMINISTIC
BEGIN
    IF p_porcentaje IS NULL THEN RETURN 0; END IF;
    RETURN IF(p_porcentaje > 0 AND p_porcentaje < 100, 1, 0);
END$$

-- Uniones por bloque de ensayo: FLOOR(100 / porcentaje); 0 si no hay bloque
-- (porcentaje <= 0 o >= 100). 10 % -> 10, 30 % -> 3.
CREATE FUNCTION fn_pe_tamano_bloque(p_porcentaje DECIMAL(18,4)) RETURNS INT
    DETERMINISTIC
BEGIN
    IF p_porcentaje IS NULL OR p_porcentaje <= 0 OR p_porcentaje >= 100 THEN RETURN 0; END IF;
    RETURN FLOOR(100 / p_porcentaje);
END$$

-- END requeridos teóricos: 0 sin uniones o sin porcentaje, todas al 100 % o más,
-- si no CEILING(total * porcentaje / 100) (7 uniones al 10 % -> 1).
CREATE FUNCTION fn_pe_end_requeridos(p_total INT, p_porcentaje DECIMAL(18,4)) RETURNS INT
    DETERMINISTIC
BEGIN
    IF p_total IS NULL OR p_total <= 0 OR p_porcentaje IS NULL OR p_porcentaje <= 0 THEN RETURN 0; END IF;
    IF p_porcentaje >= 100 THEN RETURN p_total; END IF;
    RETURN CEILING(p_total * p_porcentaje / 100);
END$$

-- Modo de asignación de circuito del asunto (CircuitoSpoolAsignacion.EsModoSpool):
-- 'SPOOL' cuando el circuito se lleva en los spools (algún tramo vivo del asunto
-- tiene circuito), si no 'UNION' (el circuito va en cada unión).
CREATE FUNCTION fn_modo_circuito_asunto(p_id_asunto INT) RETURNS VARCHAR(10)
    READS SQL DATA
BEGIN
    IF EXISTS (SELECT 1
                 FROM gstpr_wm_tramos t
                 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL
                WHERE i.id_asunto = p_id_asunto AND t.f_eliminar IS NULL AND t.id_circuito IS NOT NULL) THEN
        RETURN 'SPOOL';
    END IF;
    RETURN 'UNION';
END$$

DELIMITER ;

-- ---------------------------------------------------------------------------
-- vw_union_circuito_efectivo (CircuitoSemaforoConsultas): circuito efectivo de
-- cada unión viva. Una unión con override conserva su circuito; las demás toman
-- el de su tramo y, sin tramo o sin circuito en él, el de la unión
-- (CircuitoSpoolAsignacion.SqlExprIdCircuitoEfectivo).
-- ---------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_union_circuito_efectivo AS
SELECT u.id_union,
       u.id_isometrico,
       i.id_asunto,
       IF(IFNULL(u.circuito_override, 0) = 1, u.id_circuito, IFNULL(trm.id_circuito, u.id_circuito)) AS id_circuito_efectivo
  FROM gstpr_wm_uniones u
 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_tramos trm ON trm.id_tramo = u.id_tramo AND trm.f_eliminar IS NULL
 WHERE u.f_eliminar IS NULL;

-- ---------------------------------------------------------------------------
-- vw_gstpr_wm_desglose (Form_DodoMilenium.InformesUnionesNuevasCalidad): desglose de cada unión en
-- unidad / tipo de equipo / equipo / tarea / isométrico. Las tareas tipificadas
-- (DodoM_tipificado_tareas) cuelgan de un equipo de unidad y se aplican a
-- isométricos (DodoM_tipificado_tareas_iso).
-- ---------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_gstpr_wm_desglose AS
SELECT i.id_asunto,
       u.id_union,
       u.cod_union,
       i.id_isometrico,
       ue.id_unidad_equipo,
       t.id_tipificado_tarea,
       t.id_tarea_tipo,
       un.cod_unidad AS UNIDAD,
       te.cod_tipo_equipo AS TIPO_EQUIPO,
       eq.cod_equipo AS EQUIPO,
       IFNULL(t.descripcion, tt.descripcion) AS TAREA,
       i.cod_isometrico AS ISOMETRICO
  FROM DodoM_tipificado_tareas_iso ti
 INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL
 INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico AND u.f_eliminar IS NULL
  LEFT JOIN DodoM_tipificado_tareas_tipo tt ON tt.id_tarea_tipo = t.id_tarea_tipo
  LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo
  LEFT JOIN DodoM_norravex_equipos eq ON eq.id_equipo = ue.id_equipo
  LEFT JOIN DodoM_norravex_tipo_equipo te ON te.id_tipo_equipo = eq.id_tipo_equipo
  LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ue.id_contrato_unidad
  LEFT JOIN DodoM_norravex_unidad un ON un.id_unidad = cu.id_unidad
 WHERE ti.f_eliminar IS NULL;

-- ---------------------------------------------------------------------------
-- vw_gstpr_wm_avance_desglose (Form_DodoMilenium.InformeProyectoTotal, tmp_desglose): una fila por
-- tarea tipificada e isométrico con sus uniones (is_desglose = 1) y sus
-- materiales de la lista MTO (is_desglose = 1, sin unión); un isométrico de
-- tarea sin uniones ni materiales da una fila is_desglose = 0.
-- avance = avance de la tarea en el isométrico; avance_equipo = avance del
-- equipo ponderado por el peso de sus fases (como Resumen_Produccion).
-- ---------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_gstpr_wm_avance_desglose AS
SELECT b.id_asunto, b.is_desglose, b.id_contrato_unidad, b.id_isometrico, b.id_unidad_equipo,
       eq.id_tipo_equipo, b.id_tarea_tipo, b.id_tipificado_tarea, b.id_union, b.id_material,
       un.cod_unidad AS UNIDAD, te.cod_tipo_equipo AS TIPO_EQUIPO, eq.cod_equipo AS EQUIPO,
       b.TAREA, i.cod_isometrico AS ISOMETRICO, esp.cod_especificacion,
       b.tipo_pieza, b.descripcion, b.cantidad, b.pz, b.diametro,
       b.avance, ae.avance_equipo
  FROM (
        SELECT i.id_asunto, 1 AS is_desglose, ue.id_contrato_unidad, ti.id_isometrico, t.id_unidad_equipo,
               t.id_tarea_tipo, t.id_tipificado_tarea, u.id_union, NULL AS id_material,
               IFNULL(t.descripcion, tt.descripcion) AS TAREA,
               NULL AS tipo_pieza, NULL AS descripcion, NULL AS cantidad, 1 AS pz,
               d.diametro_centesimal AS diametro, ti.avance_tarea AS avance
          FROM DodoM_tipificado_tareas_iso ti
         INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
         INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL
         INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico AND u.f_eliminar IS NULL
          LEFT JOIN DodoM_tipificado_tareas_tipo tt ON tt.id_tarea_tipo = t.id_tarea_tipo
          LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo
          LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
          LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro
         WHERE ti.f_eliminar IS NULL
        UNION ALL
        SELECT i.id_asunto, 1, ue.id_contrato_unidad, ti.id_isometrico, t.id_unidad_equipo,
               t.id_tarea_tipo, t.id_tipificado_tarea, NULL, mto.id_material,
               IFNULL(t.descripcion, tt.descripcion),
               m.tipo_pieza, m.descripcion, mto.cantidad, 1, NULL, ti.avance_tarea
          FROM DodoM_tipificado_tareas_iso ti
         INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
         INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL
         INNER JOIN DodoM_control_materiales_MTO_gestion mto ON mto.id_isometrico = i.id_isometrico AND mto.f_eliminar IS NULL
          LEFT JOIN gstpr_prod_list_material_cliente m ON m.id_material = mto.id_material AND m.f_eliminar IS NULL
          LEFT JOIN DodoM_tipificado_tareas_tipo tt ON tt.id_tarea_tipo = t.id_tarea_tipo
          LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo
         WHERE ti.f_eliminar IS NULL
        UNION ALL
        SELECT i.id_asunto, 0, ue.id_contrato_unidad, ti.id_isometrico, t.id_unidad_equipo,
               t.id_tarea_tipo, t.id_tipificado_tarea, NULL, NULL,
               IFNULL(t.descripcion, tt.descripcion),
               NULL, NULL, NULL, NULL, NULL, ti.avance_tarea
          FROM DodoM_tipificado_tareas_iso ti
         INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
         INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL
          LEFT JOIN DodoM_tipificado_tareas_tipo tt ON tt.id_tarea_tipo = t.id_tarea_tipo
          LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo
         WHERE ti.f_eliminar IS NULL
           AND NOT EXISTS (SELECT 1 FROM gstpr_wm_uniones u0 WHERE u0.id_isometrico = i.id_isometrico AND u0.f_eliminar IS NULL)
           AND NOT EXISTS (SELECT 1 FROM DodoM_control_materiales_MTO_gestion m0 WHERE m0.id_isometrico = i.id_isometrico AND m0.f_eliminar IS NULL)
       ) b
 INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = b.id_isometrico
  LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = b.id_isometrico AND gi.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = gi.especificacion
  LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = b.id_unidad_equipo
  LEFT JOIN DodoM_norravex_equipos eq ON eq.id_equipo = ue.id_equipo
  LEFT JOIN DodoM_norravex_tipo_equipo te ON te.id_tipo_equipo = eq.id_tipo_equipo
  LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ue.id_contrato_unidad
  LEFT JOIN DodoM_norravex_unidad un ON un.id_unidad = cu.id_unidad
  LEFT JOIN (
        SELECT fa.id_unidad_equipo,
               ROUND(SUM(IFNULL(a.avance, 0) * fe.peso) / NULLIF(SUM(fe.peso), 0), 3) AS avance_equipo
          FROM DodoM_norravex_fases_aplicadas fa
         INNER JOIN DodoM_norravex_fases_tipo_equipo fe ON fe.id_fase_tipo_equipo = fa.id_fase_tipo_equipo AND fe.f_eliminar IS NULL
          LEFT JOIN DodoM_norravex_avances_equipos a ON a.id_fase_aplicada = fa.id_fase_aplicada AND a.f_eliminar IS NULL AND a.f_anular IS NULL
         WHERE fa.f_eliminar IS NULL AND fa.f_anular IS NULL
         GROUP BY fa.id_unidad_equipo
       ) ae ON ae.id_unidad_equipo = b.id_unidad_equipo;

-- ---------------------------------------------------------------------------
-- vw_gstpr_wm_avance_produccion (Form_DodoMilenium.InformeProyectoTotal, tmp_prod): producción de
-- cada unión viva por tarea tipificada de su isométrico: características,
-- estado de fabricación/activo, operaciones hechas (is_*), pulgadas y avances
-- de la unión, del isométrico y de la unidad (fracción 0..1 de uniones
-- soldadas o embridadas).
-- ---------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_gstpr_wm_avance_produccion AS
SELECT x.*,
       SUM(x.pulgadas) OVER (PARTITION BY x.id_isometrico, x.id_tarea_tipo) AS pulgadas_isometrico,
       AVG(x.avance_union) OVER (PARTITION BY x.id_isometrico, x.id_tarea_tipo) AS avance_total_isometrico,
       AVG(x.avance_union) OVER (PARTITION BY x.id_contrato_unidad, x.id_tarea_tipo) AS avance_total_unidad
  FROM (
        SELECT i.id_asunto, i.id_contrato_unidad, u.id_union, u.id_isometrico, t.id_tarea_tipo,
               u.cod_union,
               sch.`schedule`, rt.rating, g.tie_in, g.autorizacion_cambio,
               eu.id_estado_fabricacion, ef.cod_estado_fabricacion, ea.cod_estado_activo,
               ub.cod_ubicacion, tu.tipo_union, m.material, um.unidad_medida,
               g.peso, g.num_pernos, d.diametro_pulgadas,
               IFNULL(p.cuenta, IFNULL(tu.cuenta_soldadas, 1)) AS cuenta,
               d.diametro_centesimal * IFNULL(p.cuenta, IFNULL(tu.cuenta_soldadas, 1)) AS pulgadas,
               IF(p.fecha_armado IS NOT NULL OR p.fecha_punteado IS NOT NULL, 1, 0) AS is_corte,
               IF(p.fecha_armado IS NOT NULL OR p.fecha_punteado IS NOT NULL, 1, 0) AS is_bisel,
               IF(p.fecha_soldado IS NOT NULL, 1, 0) AS is_soldadura,
               IF(p.fecha_embridado IS NOT NULL, 1, 0) AS is_embridado,
               IF(p.fecha_apriete IS NOT NULL, 1, 0) AS is_par_apriete,
               IF(p.fecha_soldado IS NOT NULL OR p.fecha_apriete IS NOT NULL OR p.fecha_embridado IS NOT NULL, 1, 0) AS avance_union,
               IF(p.fecha_soldado IS NOT NULL OR p.fecha_apriete IS NOT NULL OR p.fecha_embridado IS NOT NULL, 100, 0) AS avance_produccion
          FROM gstpr_wm_uniones u
         INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
         INNER JOIN DodoM_tipificado_tareas_iso ti ON ti.id_isometrico = i.id_isometrico AND ti.f_eliminar IS NULL
         INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_datos_estados_union eu ON eu.id_union = u.id_union AND eu.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_estados_fabricacion ef ON ef.id_estado_fabricacion = eu.id_estado_fabricacion
          LEFT JOIN gstpr_wm_estados_activos ea ON ea.id_estado_activo = eu.id_estado_activo
          LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro
          LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
          LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
          LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.`schedule`
          LEFT JOIN gstpr_iso_rating rt ON rt.id_rating = g.rating
          LEFT JOIN gstpr_iso_material m ON m.id_material = g.material
          LEFT JOIN gstpr_wm_unidades_medida um ON um.id_unidad_media = g.unidad_medida
         WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
       ) x;

-- ---------------------------------------------------------------------------
-- vw_gstpr_wm_ejecutado (Certificacion_origen_2.ConsultaCertificacion, Form_DodoMilenium.InformeProyectoTotal tmp_ejecutado):
-- importe estimado y ejecutado por línea de preciario de cada unión (preciario
-- de sus características) y tarea. UD_estimado/cantidad = unidades de la unión
-- (pulgadas si la unidad es 'Pulgadas', si no peso o 1), cuenta = nº de
-- soldaduras, avance_equipo = % de avance de la unión (0 o 100).
-- ---------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_gstpr_wm_ejecutado AS
SELECT y.*,
       ROUND(y.UD_estimado * y.precio_unitario, 2) AS total_estimado,
       ROUND(y.UD_estimado * y.precio_unitario * y.avance_equipo / 100, 2) AS total_ejecutado
  FROM (
        SELECT i.id_asunto, i.id_contrato_unidad, u.id_union, u.id_isometrico, NULL AS id_material,
               t.id_tarea_tipo,
               pr.id_preciario, pr.subcapitulo AS capitulo, pr.linea, pr.descripcion, pr.precio_unitario,
               IFNULL(um.unidad_medida, pr.unidad) AS unidad_medida,
               IFNULL(p.cuenta, IFNULL(tu.cuenta_soldadas, 1)) AS cuenta,
               CASE WHEN IFNULL(um.unidad_medida, pr.unidad) = 'Pulgadas'
                    THEN d.diametro_centesimal * IFNULL(p.cuenta, IFNULL(tu.cuenta_soldadas, 1))
                    ELSE IFNULL(g.peso, 1) END AS cantidad,
               CASE WHEN IFNULL(um.unidad_medida, pr.unidad) = 'Pulgadas'
                    THEN d.diametro_centesimal * IFNULL(p.cuenta, IFNULL(tu.cuenta_soldadas, 1))
                    ELSE IFNULL(g.peso, 1) END AS UD_estimado,
               IF(p.fecha_soldado IS NOT NULL OR p.fecha_apriete IS NOT NULL OR p.fecha_embridado IS NOT NULL, 100, 0) AS avance_equipo
          FROM gstpr_wm_uniones u
         INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
         INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
          LEFT JOIN gstpr_prod_preciario pr ON pr.id_preciario = g.Preciario
          LEFT JOIN DodoM_tipificado_tareas_iso ti ON ti.id_isometrico = i.id_isometrico AND ti.f_eliminar IS NULL
          LEFT JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
          LEFT JOIN gstpr_iso_diametros d ON d.id_diametro = g.diametro
          LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
          LEFT JOIN gstpr_wm_unidades_medida um ON um.id_unidad_media = g.unidad_medida
         WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
       ) y;
