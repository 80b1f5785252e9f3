-- =============================================================================
-- JalnoVio · procedimientos almacenados (MariaDB 10.11), base de datos `intranet`.
-- Cada procedimiento hace lo que piden sus llamadores en el código VB (argumentos,
-- conjuntos de resultados y columnas que leen, filas que dejan escritas).
-- Cargar después de 01_schema.sql y 02_views_functions.sql.
-- =============================================================================

DELIMITER $$

-- =============================================================================
-- TRAMOS (Gestion_Tramos)
-- =============================================================================

-- Alta de un tramo en el isométrico: fila en gstpr_wm_tramos, su estado inicial y sus
-- características generales con la siguiente posición del esquema.
DROP PROCEDURE IF EXISTS cf_insertar_tramo_wm $$
CREATE PROCEDURE cf_insertar_tramo_wm(IN p_id_isometrico INT, IN p_cod_tramo VARCHAR(255), IN p_e_crear VARCHAR(50))
BEGIN
    DECLARE v_id_tramo INT;
    DECLARE v_pos INT;
    SELECT IFNULL(MAX(tg.posicion), 0) + 1 INTO v_pos
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_datos_caracteristicas_tramo_generales tg ON tg.id_tramo = t.id_tramo AND tg.f_eliminar IS NULL
     WHERE t.id_isometrico = p_id_isometrico AND t.f_eliminar IS NULL;
    INSERT INTO gstpr_wm_tramos (id_isometrico, cod_tramo, f_crear, e_crear)
    VALUES (p_id_isometrico, TRIM(p_cod_tramo), NOW(), p_e_crear);
    SET v_id_tramo = LAST_INSERT_ID();
    INSERT INTO gstpr_wm_datos_estados_tramo (id_tramo, id_estado_activo, id_estado_fabricacion, id_estado_ensayo,
                                              f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear)
    VALUES (v_id_tramo, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), p_e_crear);
    INSERT INTO gstpr_wm_datos_caracteristicas_tramo_generales (id_tramo, posicion, f_crear, e_crear)
    VALUES (v_id_tramo, v_pos, NOW(), p_e_crear);
    -- Gestion_Tramos lo llama con ejecutar_insert, que lee la columna LAST_INSERT_ID().
    SELECT v_id_tramo AS `LAST_INSERT_ID()`;
END $$

-- Baja lógica de los tramos de la lista (ids separados por comas): tramo, estado y
-- características; las uniones del tramo quedan sin tramo y el esquema se renumera.
DROP PROCEDURE IF EXISTS cf_eliminar_tramo_wm $$
CREATE PROCEDURE cf_eliminar_tramo_wm(IN p_ids_tramo TEXT, IN p_e_eliminar VARCHAR(50))
BEGIN
    DECLARE v_ids TEXT DEFAULT REPLACE(IFNULL(p_ids_tramo, ''), ' ', '');
    DROP TEMPORARY TABLE IF EXISTS tmp_cf_tramos_baja;
    CREATE TEMPORARY TABLE tmp_cf_tramos_baja (id_tramo INT PRIMARY KEY, id_isometrico INT);
    INSERT IGNORE INTO tmp_cf_tramos_baja (id_tramo, id_isometrico)
    SELECT t.id_tramo, t.id_isometrico FROM gstpr_wm_tramos t
     WHERE t.f_eliminar IS NULL AND FIND_IN_SET(t.id_tramo, v_ids) > 0;

    UPDATE gstpr_wm_tramos t JOIN tmp_cf_tramos_baja b ON b.id_tramo = t.id_tramo
       SET t.f_eliminar = NOW(), t.e_eliminar = p_e_eliminar;
    UPDATE gstpr_wm_datos_caracteristicas_tramo_generales tg JOIN tmp_cf_tramos_baja b ON b.id_tramo = tg.id_tramo
       SET tg.f_eliminar = NOW(), tg.e_eliminar = p_e_eliminar
     WHERE tg.f_eliminar IS NULL;
    UPDATE gstpr_wm_datos_estados_tramo st JOIN tmp_cf_tramos_baja b ON b.id_tramo = st.id_tramo
       SET st.f_eliminar = NOW(), st.e_eliminar = p_e_eliminar
     WHERE st.f_eliminar IS NULL;
    UPDATE gstpr_wm_uniones u JOIN tmp_cf_tramos_baja b ON b.id_tramo = u.id_tramo
       SET u.id_tramo = NULL,
           u.id_circuito = IF(IFNULL(u.circuito_override, 0) = 1, u.id_circuito, NULL)
     WHERE u.f_eliminar IS NULL;

    -- Renumeración 1..n de los tramos vivos de los isométricos afectados.
    UPDATE gstpr_wm_datos_caracteristicas_tramo_generales tg
      JOIN (SELECT tg2.id_datos_caracteristicas_tramo AS id_dct,
                   ROW_NUMBER() OVER (PARTITION BY t.id_isometrico ORDER BY IFNULL(tg2.posicion, 999999), t.id_tramo) AS rn
              FROM gstpr_wm_tramos t
              JOIN gstpr_wm_datos_caracteristicas_tramo_generales tg2 ON tg2.id_tramo = t.id_tramo AND tg2.f_eliminar IS NULL
             WHERE t.f_eliminar IS NULL
               AND t.id_isometrico IN (SELECT DISTINCT id_isometrico FROM tmp_cf_tramos_baja)) x
        ON x.id_dct = tg.id_datos_caracteristicas_tramo
       SET tg.posicion = x.rn;
    SELECT COUNT(*) AS `LAST_INSERT_ID()` FROM tmp_cf_tramos_baja;
    DROP TEMPORARY TABLE IF EXISTS tmp_cf_tramos_baja;
END $$

-- Mueve el tramo a la posición indicada dentro del esquema de su isométrico y desplaza
-- el resto (posiciones 1..n sin huecos).
DROP PROCEDURE IF EXISTS cf_mover_tramo_wm $$
CREATE PROCEDURE cf_mover_tramo_wm(IN p_id_tramo INT, IN p_num_orden INT, IN p_e_mod VARCHAR(50))
BEGIN
    DECLARE v_iso INT;
    DECLARE v_n INT;
    DECLARE v_dest INT;
    SELECT id_isometrico INTO v_iso FROM gstpr_wm_tramos WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL;
    IF v_iso IS NOT NULL THEN
        -- El tramo sin fila de características recibe una.
        INSERT INTO gstpr_wm_datos_caracteristicas_tramo_generales (id_tramo, posicion, f_crear, e_crear)
        SELECT p_id_tramo, 999999, NOW(), p_e_mod FROM DUAL
         WHERE NOT EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_tramo_generales
                            WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL);
        SELECT COUNT(*) INTO v_n FROM gstpr_wm_tramos WHERE id_isometrico = v_iso AND f_eliminar IS NULL;
        SET v_dest = LEAST(GREATEST(IFNULL(p_num_orden, 1), 1), v_n);
        UPDATE gstpr_wm_datos_caracteristicas_tramo_generales tg
          JOIN (SELECT tg2.id_datos_caracteristicas_tramo AS id_dct, t.id_tramo,
                       ROW_NUMBER() OVER (ORDER BY IFNULL(tg2.posicion, 999999), t.id_tramo) AS rn
                  FROM gstpr_wm_tramos t
                  JOIN gstpr_wm_datos_caracteristicas_tramo_generales tg2 ON tg2.id_tramo = t.id_tramo AND tg2.f_eliminar IS NULL
                 WHERE t.id_isometrico = v_iso AND t.f_eliminar IS NULL AND t.id_tramo <> p_id_tramo) x
            ON x.id_dct = tg.id_datos_caracteristicas_tramo
           SET tg.posicion = IF(x.rn >= v_dest, x.rn + 1, x.rn);
        UPDATE gstpr_wm_datos_caracteristicas_tramo_generales
           SET posicion = v_dest
         WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL;
    END IF;
    SELECT p_id_tramo AS `LAST_INSERT_ID()`;
END $$

-- =============================================================================
-- CIRCUITO DE TRAMOS (CircuitoSpoolAsignacion, modo SPOOL)
-- =============================================================================

-- Asigna (o quita con NULL) el circuito del tramo y lo hereda a sus uniones sin override.
-- p_forzar_override = 1 también pisa las uniones con override.
DROP PROCEDURE IF EXISTS sp_asignar_circuito_tramo $$
CREATE PROCEDURE sp_asignar_circuito_tramo(IN p_id_tramo INT, IN p_id_circuito INT, IN p_e_crear VARCHAR(50), IN p_forzar_override TINYINT)
BEGIN
    IF NOT EXISTS (SELECT 1 FROM gstpr_wm_tramos WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tramo inexistente o eliminado.';
    END IF;
    IF p_id_circuito IS NOT NULL AND NOT EXISTS (SELECT 1 FROM gstpr_wm_circuitos WHERE id_circuito = p_id_circuito AND f_eliminar IS NULL) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Circuito inexistente o eliminado.';
    END IF;
    UPDATE gstpr_wm_tramos SET id_circuito = p_id_circuito WHERE id_tramo = p_id_tramo;
    UPDATE gstpr_wm_uniones
       SET id_circuito = p_id_circuito,
           circuito_override = IF(IFNULL(p_forzar_override, 0) = 1, 0, circuito_override),
           e_crear = p_e_crear, f_crear = NOW()
     WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL
       AND (IFNULL(circuito_override, 0) = 0 OR IFNULL(p_forzar_override, 0) = 1);
END $$

-- Asigna el circuito a todos los tramos vivos del isométrico.
DROP PROCEDURE IF EXISTS sp_asignar_circuito_isometrico_todos_tramos $$
CREATE PROCEDURE sp_asignar_circuito_isometrico_todos_tramos(IN p_id_isometrico INT, IN p_id_circuito INT, IN p_e_crear VARCHAR(50))
BEGIN
    DECLARE v_fin INT DEFAULT 0;
    DECLARE v_tramo INT;
    DECLARE cur CURSOR FOR SELECT id_tramo FROM gstpr_wm_tramos WHERE id_isometrico = p_id_isometrico AND f_eliminar IS NULL;
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET v_fin = 1;
    OPEN cur;
    bucle: LOOP
        FETCH cur INTO v_tramo;
        IF v_fin = 1 THEN LEAVE bucle; END IF;
        CALL sp_asignar_circuito_tramo(v_tramo, p_id_circuito, p_e_crear, 0);
    END LOOP;
    CLOSE cur;
END $$

-- Resuelve el circuito por nomenclatura (testpack) en el asunto del tramo; si no existe y
-- p_crear = 1 lo da de alta. Después asigna el tramo.
DROP PROCEDURE IF EXISTS sp_asignar_circuito_tramo_nomenclatura $$
CREATE PROCEDURE sp_asignar_circuito_tramo_nomenclatura(IN p_id_tramo INT, IN p_nomenclatura VARCHAR(255), IN p_e_crear VARCHAR(50), IN p_crear TINYINT)
BEGIN
    DECLARE v_asunto INT;
    DECLARE v_circ INT;
    DECLARE v_nom VARCHAR(255) DEFAULT TRIM(IFNULL(p_nomenclatura, ''));
    SELECT i.id_asunto INTO v_asunto
      FROM gstpr_wm_tramos t JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico
     WHERE t.id_tramo = p_id_tramo AND t.f_eliminar IS NULL;
    IF v_asunto IS NULL THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tramo inexistente o sin asunto.';
    END IF;
    IF v_nom = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Nomenclatura vacía.';
    END IF;
    SELECT c.id_circuito INTO v_circ FROM gstpr_wm_circuitos c
     WHERE c.id_asunto = v_asunto AND c.f_eliminar IS NULL
       AND (UPPER(TRIM(c.nomenclatura)) = UPPER(v_nom) OR UPPER(TRIM(c.cod_circuito)) = UPPER(v_nom))
     ORDER BY (UPPER(TRIM(c.nomenclatura)) = UPPER(v_nom)) DESC, c.id_circuito LIMIT 1;
    IF v_circ IS NULL THEN
        IF IFNULL(p_crear, 0) = 1 THEN
            INSERT INTO gstpr_wm_circuitos (id_asunto, cod_circuito, nomenclatura, f_crear, e_crear)
            VALUES (v_asunto, v_nom, v_nom, NOW(), p_e_crear);
            SET v_circ = LAST_INSERT_ID();
        ELSE
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'No existe circuito con esa nomenclatura.';
        END IF;
    END IF;
    CALL sp_asignar_circuito_tramo(p_id_tramo, v_circ, p_e_crear, 0);
END $$

-- =============================================================================
-- ETAPAS DE TRAMO (SpoolEtapasRecalc / SpoolLiberacionRecalc) en DodoM_tramos_fechas_datos
-- Etapas: 15 erected (primera punteada en zona F), 19 welded (todas las uniones F
-- soldadas), 20 supported (soldado + todos los soportes soldados), 22-25 liberación.
-- =============================================================================

-- Deja una sola fila viva (id_tramo, etapa) con la fecha dada; NULL la da de baja.
DROP PROCEDURE IF EXISTS sp_tramo_fijar_etapa $$
CREATE PROCEDURE sp_tramo_fijar_etapa(IN p_id_tramo INT, IN p_etapa INT, IN p_fecha DATETIME, IN p_e_crear VARCHAR(50))
BEGIN
    IF p_fecha IS NULL THEN
        UPDATE DodoM_tramos_fechas_datos SET f_eliminar = NOW(), e_eliminar = p_e_crear
         WHERE id_tramo = p_id_tramo AND id_etapa_produccion = p_etapa AND f_eliminar IS NULL;
    ELSEIF EXISTS (SELECT 1 FROM DodoM_tramos_fechas_datos WHERE id_tramo = p_id_tramo AND id_etapa_produccion = p_etapa AND f_eliminar IS NULL) THEN
        UPDATE DodoM_tramos_fechas_datos SET f_etapa = p_fecha, e_crear = p_e_crear, f_crear = NOW()
         WHERE id_tramo = p_id_tramo AND id_etapa_produccion = p_etapa AND f_eliminar IS NULL
           AND NOT (f_etapa <=> p_fecha);
    ELSE
        INSERT INTO DodoM_tramos_fechas_datos (id_tramo, id_etapa_produccion, f_etapa, e_crear, f_crear)
        VALUES (p_id_tramo, p_etapa, p_fecha, p_e_crear, NOW());
    END IF;
END $$

DROP PROCEDURE IF EXISTS sp_tramo_recalc_etapas_zona_f $$
CREATE PROCEDURE sp_tramo_recalc_etapas_zona_f(IN p_id_tramo INT, IN p_e_crear VARCHAR(50), IN p_cod VARCHAR(50), IN p_det VARCHAR(500))
BEGIN
    DECLARE v_n_f INT DEFAULT 0;
    DECLARE v_n_sold INT DEFAULT 0;
    DECLARE v_min_punt DATETIME;
    DECLARE v_max_sold DATETIME;
    DECLARE v_n_sop INT DEFAULT 0;
    DECLARE v_n_sop_sold INT DEFAULT 0;
    DECLARE v_max_sop DATETIME;
    DECLARE v_vivo INT DEFAULT 0;
    DECLARE v_e VARCHAR(50) DEFAULT IFNULL(p_e_crear, 'sistema');
    SELECT COUNT(*) INTO v_vivo FROM gstpr_wm_tramos WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL;
    IF v_vivo > 0 THEN
        SELECT COUNT(DISTINCT u.id_union),
               COUNT(DISTINCT IF(p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1, u.id_union, NULL)),
               MIN(IF(p.fecha_punteado IS NOT NULL AND YEAR(p.fecha_punteado) > 1, p.fecha_punteado, NULL)),
               MAX(IF(p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1, p.fecha_soldado, NULL))
          INTO v_n_f, v_n_sold, v_min_punt, v_max_sold
          FROM gstpr_wm_uniones u
          JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
          JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo AND UPPER(TRIM(ub.cod_ubicacion)) = 'F'
          LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
         WHERE u.id_tramo = p_id_tramo AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0;
        SELECT COUNT(DISTINCT s.id_soporte), COUNT(DISTINCT fs.id_soporte), MAX(fs.f_etapa)
          INTO v_n_sop, v_n_sop_sold, v_max_sop
          FROM DodoM_soportes s
          LEFT JOIN DodoM_soportes_fechas_datos fs ON fs.id_soporte = s.id_soporte AND fs.f_eliminar IS NULL AND fs.id_soporte_fechas = 5
         WHERE s.id_tramo = p_id_tramo AND s.f_eliminar IS NULL;
        CALL sp_tramo_fijar_etapa(p_id_tramo, 15, v_min_punt, v_e);
        CALL sp_tramo_fijar_etapa(p_id_tramo, 19, IF(v_n_f > 0 AND v_n_sold = v_n_f, v_max_sold, NULL), v_e);
        CALL sp_tramo_fijar_etapa(p_id_tramo, 20,
             IF(v_n_f > 0 AND v_n_sold = v_n_f AND v_n_sop > 0 AND v_n_sop_sold = v_n_sop, GREATEST(v_max_sold, v_max_sop), NULL), v_e);
    END IF;
    SELECT p_id_tramo AS id_tramo, v_n_f AS uniones_f, v_n_sold AS uniones_f_soldadas,
           v_n_sop AS soportes, v_n_sop_sold AS soportes_soldados, p_cod AS motivo_cod, p_det AS motivo_detalle;
END $$

-- Recalcula el tramo actual de la unión y, si cambió, también el tramo previo.
DROP PROCEDURE IF EXISTS sp_tramo_sync_etapas_zona_f $$
CREATE PROCEDURE sp_tramo_sync_etapas_zona_f(IN p_id_union INT, IN p_e_crear VARCHAR(50), IN p_id_tramo_prev INT)
BEGIN
    DECLARE v_tramo INT;
    SELECT id_tramo INTO v_tramo FROM gstpr_wm_uniones WHERE id_union = p_id_union AND f_eliminar IS NULL;
    IF v_tramo IS NOT NULL AND v_tramo > 0 THEN
        CALL sp_tramo_recalc_etapas_zona_f(v_tramo, p_e_crear, 'SYNC_UNION', CONCAT('Unión ', p_id_union));
    END IF;
    IF p_id_tramo_prev IS NOT NULL AND p_id_tramo_prev > 0 AND NOT (p_id_tramo_prev <=> v_tramo) THEN
        CALL sp_tramo_recalc_etapas_zona_f(p_id_tramo_prev, p_e_crear, 'SYNC_UNION_PREV', CONCAT('Unión ', p_id_union));
    END IF;
END $$

-- Liberación del tramo (pintura / ENDs) para taller o campo: con el flag a 1 la etapa
-- queda con fecha (se conserva la ya existente); a 0 se da de baja.
DROP PROCEDURE IF EXISTS sp_tramo_recalc_etapa_liberado $$
CREATE PROCEDURE sp_tramo_recalc_etapa_liberado(IN p_id_tramo INT, IN p_zona VARCHAR(10), IN p_etapa_pintura INT, IN p_etapa_ends INT,
                                                IN p_ok_remesa TINYINT, IN p_ok_informe TINYINT, IN p_e_crear VARCHAR(50),
                                                IN p_cod VARCHAR(50), IN p_det VARCHAR(500))
BEGIN
    DECLARE v_e VARCHAR(50) DEFAULT IFNULL(p_e_crear, '1000');
    IF NOT EXISTS (SELECT 1 FROM gstpr_wm_tramos WHERE id_tramo = p_id_tramo AND f_eliminar IS NULL) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tramo inexistente o eliminado.';
    END IF;
    IF IFNULL(p_ok_remesa, 0) = 1 THEN
        IF NOT EXISTS (SELECT 1 FROM DodoM_tramos_fechas_datos WHERE id_tramo = p_id_tramo AND id_etapa_produccion = p_etapa_pintura AND f_eliminar IS NULL) THEN
            CALL sp_tramo_fijar_etapa(p_id_tramo, p_etapa_pintura, NOW(), v_e);
        END IF;
    ELSE
        CALL sp_tramo_fijar_etapa(p_id_tramo, p_etapa_pintura, NULL, v_e);
    END IF;
    IF IFNULL(p_ok_informe, 0) = 1 THEN
        IF NOT EXISTS (SELECT 1 FROM DodoM_tramos_fechas_datos WHERE id_tramo = p_id_tramo AND id_etapa_produccion = p_etapa_ends AND f_eliminar IS NULL) THEN
            CALL sp_tramo_fijar_etapa(p_id_tramo, p_etapa_ends, NOW(), v_e);
        END IF;
    ELSE
        CALL sp_tramo_fijar_etapa(p_id_tramo, p_etapa_ends, NULL, v_e);
    END IF;
END $$

-- =============================================================================
-- MATERIAL AL EXTREMO (PorcentajeEndConfigUnionesPersistencia.EjecutarMaterialExtremo)
-- Para cada extremo sin material con tipo de pieza y Ø, busca en las necesidades del
-- asunto (DodoM_cm_necesidad) del isométrico de la unión un único material del mismo
-- tipo de pieza y Ø: primero en el spool de la unión, si no en el isométrico.
-- 'simular' solo cuenta; 'asignar' escribe id_materialN con origen 'auto';
-- 'deshacer' quita los materiales de origen 'auto' y cuenta los quitados.
-- =============================================================================
DROP PROCEDURE IF EXISTS sp_wm_material_extremo_asignar $$
CREATE PROCEDURE sp_wm_material_extremo_asignar(IN p_id_asunto INT, IN p_accion VARCHAR(20), IN p_id_usuario INT)
BEGIN
    DECLARE v_acc VARCHAR(20) DEFAULT LOWER(TRIM(IFNULL(p_accion, 'simular')));
    DECLARE v_e1 INT DEFAULT 0;
    DECLARE v_e2 INT DEFAULT 0;
    IF v_acc = 'deshacer' THEN
        SELECT IFNULL(SUM(c.origen_material1 = 'auto'), 0), IFNULL(SUM(c.origen_material2 = 'auto'), 0) INTO v_e1, v_e2
          FROM gstpr_wm_datos_caracteristicas_union_configuracion c
          JOIN gstpr_wm_uniones u ON u.id_union = c.id_union AND u.f_eliminar IS NULL
          JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
         WHERE c.f_eliminar IS NULL;
        UPDATE gstpr_wm_datos_caracteristicas_union_configuracion c
          JOIN gstpr_wm_uniones u ON u.id_union = c.id_union AND u.f_eliminar IS NULL
          JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
           SET c.id_material1 = IF(c.origen_material1 = 'auto', NULL, c.id_material1),
               c.origen_material1 = IF(c.origen_material1 = 'auto', '', c.origen_material1),
               c.id_material2 = IF(c.origen_material2 = 'auto', NULL, c.id_material2),
               c.origen_material2 = IF(c.origen_material2 = 'auto', '', c.origen_material2)
         WHERE c.f_eliminar IS NULL AND (c.origen_material1 = 'auto' OR c.origen_material2 = 'auto');
        SELECT 'deshacer' AS accion, v_e1 AS extremo1, v_e2 AS extremo2, 0 AS por_spool, 0 AS por_isometrico;
    ELSE
        DROP TEMPORARY TABLE IF EXISTS tmp_mat_cand;
        CREATE TEMPORARY TABLE tmp_mat_cand (id_union INT, id_isometrico INT, id_spool INT, id_material INT, id_tipo_pieza INT, id_diametro INT,
                                             KEY (id_union)) ENGINE=MEMORY;
        INSERT INTO tmp_mat_cand
        SELECT DISTINCT u.id_union, u.id_isometrico, IFNULL(n.id_spool, 0), m.id_material, IFNULL(te.id_tipo_pieza, 0), IFNULL(m.id_diametro, 0)
          FROM gstpr_wm_uniones u
          JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
          JOIN DodoM_cm_necesidad n ON n.id_asunto = p_id_asunto AND n.id_isometrico = u.id_isometrico AND n.f_eliminar IS NULL
          JOIN gstpr_prod_list_material_cliente m ON m.id_material = n.id_material AND m.f_eliminar IS NULL
          LEFT JOIN DodoM_wm_tipo_pieza_elemento te ON CONVERT(te.tipo_pieza_material USING latin1) = CONVERT(TRIM(m.tipo_pieza) USING latin1)
         WHERE u.f_eliminar IS NULL;

        DROP TEMPORARY TABLE IF EXISTS tmp_mat_ext;
        CREATE TEMPORARY TABLE tmp_mat_ext (id_datos INT, lado TINYINT, id_material INT, alcance VARCHAR(12)) ENGINE=MEMORY;
        -- Extremo 1 y 2: candidato único del spool; si no hay, candidato único del isométrico.
        INSERT INTO tmp_mat_ext
        SELECT x.id_datos_configuracion_union, x.lado,
               IF(x.n_spool = 1, x.mat_spool, x.mat_iso), IF(x.n_spool = 1, 'spool', 'isometrico')
          FROM (SELECT c.id_datos_configuracion_union, l.lado,
                       COUNT(DISTINCT IF(k.id_spool = IFNULL(u.id_tramo, 0) AND IFNULL(u.id_tramo, 0) > 0, k.id_material, NULL)) AS n_spool,
                       MAX(IF(k.id_spool = IFNULL(u.id_tramo, 0) AND IFNULL(u.id_tramo, 0) > 0, k.id_material, NULL)) AS mat_spool,
                       COUNT(DISTINCT k.id_material) AS n_iso, MAX(k.id_material) AS mat_iso
                  FROM gstpr_wm_datos_caracteristicas_union_configuracion c
                  JOIN gstpr_wm_uniones u ON u.id_union = c.id_union AND u.f_eliminar IS NULL
                  JOIN (SELECT 1 AS lado UNION ALL SELECT 2) l
                  JOIN tmp_mat_cand k ON k.id_union = c.id_union
                       AND k.id_tipo_pieza = IF(l.lado = 1, c.id_elemento1, c.id_elemento2)
                       AND k.id_diametro = IF(l.lado = 1, c.id_diametro1, c.id_diametro2)
                 WHERE c.f_eliminar IS NULL
                   AND IFNULL(IF(l.lado = 1, c.id_material1, c.id_material2), 0) = 0
                   AND IFNULL(IF(l.lado = 1, c.id_elemento1, c.id_elemento2), 0) > 0
                   AND IFNULL(IF(l.lado = 1, c.id_diametro1, c.id_diametro2), 0) > 0
                 GROUP BY c.id_datos_configuracion_union, l.lado) x
         WHERE x.n_spool = 1 OR (x.n_spool = 0 AND x.n_iso = 1);

        IF v_acc = 'asignar' THEN
            UPDATE gstpr_wm_datos_caracteristicas_union_configuracion c
              JOIN tmp_mat_ext e ON e.id_datos = c.id_datos_configuracion_union AND e.lado = 1
               SET c.id_material1 = e.id_material, c.origen_material1 = 'auto',
                   c.e_crear = IFNULL(p_id_usuario, c.e_crear), c.f_crear = NOW();
            UPDATE gstpr_wm_datos_caracteristicas_union_configuracion c
              JOIN tmp_mat_ext e ON e.id_datos = c.id_datos_configuracion_union AND e.lado = 2
               SET c.id_material2 = e.id_material, c.origen_material2 = 'auto',
                   c.e_crear = IFNULL(p_id_usuario, c.e_crear), c.f_crear = NOW();
        END IF;
        SELECT IF(v_acc = 'asignar', 'asignar', 'simular') AS accion,
               IFNULL(SUM(lado = 1), 0) AS extremo1, IFNULL(SUM(lado = 2), 0) AS extremo2,
               IFNULL(SUM(alcance = 'spool'), 0) AS por_spool, IFNULL(SUM(alcance = 'isometrico'), 0) AS por_isometrico
          FROM tmp_mat_ext;
        DROP TEMPORARY TABLE IF EXISTS tmp_mat_ext;
        DROP TEMPORARY TABLE IF EXISTS tmp_mat_cand;
    END IF;
END $$

-- =============================================================================
-- CRONOGRAMA (Cronograma.bt_calcular_Click → Funciones.Ejecutar_Cronograma)
-- Reparte las pulgadas pendientes de soldar de los spools del asunto (y los kg de sus
-- soportes) en periodos D/S/M. Devuelve 14 tablas en el orden de DodoM_tablas_dataset
-- (dataset_principal 'cronograma'):
--  0 dt_parametros, 1 dt_isometricos, 2 dt_tramos, 3 dt_soportes,
--  4 dt_liberacion_isometricos, 5 dt_periodos, 6 dt_ejecucion_spools,
--  7 dt_ejecucion_soportes, 8 dt_ejecucion_isometricos, 9 dt_resumen_periodo,
--  10 dt_resumen_isometrico, 11 dt_pendientes_spools, 12 dt_pendientes_soportes,
--  13 dt_cronograma_horizontal.
-- Continuo (CR): la capacidad por periodo es ratio × total / nº de periodos entre las
-- fechas. Punto fijo (PF): la capacidad por periodo es ratio × total y los periodos
-- siguen desde la fecha de inicio hasta terminar.
-- =============================================================================
DROP PROCEDURE IF EXISTS cf_cronograma_calcular $$
CREATE PROCEDURE cf_cronograma_calcular(IN p_asunto INT, IN p_fecha_inicio DATE, IN p_fecha_fin DATE, IN p_ratio_spool DECIMAL(10,4),
                                        IN p_ratio_soportes DECIMAL(10,4), IN p_tipo_periodo VARCHAR(2), IN p_tipo_soporte VARCHAR(2),
                                        IN p_continuidad VARCHAR(5), IN p_soportes_en_tramo VARCHAR(5), IN p_zona_liberada VARCHAR(5),
                                        IN p_punto_fijo TINYINT)
BEGIN
    DECLARE v_tp CHAR(1) DEFAULT UPPER(LEFT(IFNULL(p_tipo_periodo, 'S'), 1));
    DECLARE v_ini DATE;
    DECLARE v_fin DATE;
    DECLARE v_n INT DEFAULT 1;
    DECLARE v_total_pulg DECIMAL(18,4) DEFAULT 0;
    DECLARE v_total_kg DECIMAL(18,4) DEFAULT 0;
    DECLARE v_cap_pulg DECIMAL(18,4);
    DECLARE v_cap_kg DECIMAL(18,4);
    DECLARE v_rs DECIMAL(10,4) DEFAULT IF(IFNULL(p_ratio_spool, 0) <= 0, 1, p_ratio_spool);
    DECLARE v_rk DECIMAL(10,4) DEFAULT IF(IFNULL(p_ratio_soportes, 0) <= 0, 1, p_ratio_soportes);
    DECLARE v_i INT DEFAULT 0;
    DECLARE v_cols TEXT;

    SET v_ini = CASE v_tp WHEN 'M' THEN DATE_FORMAT(p_fecha_inicio, '%Y-%m-01')
                          WHEN 'S' THEN p_fecha_inicio - INTERVAL WEEKDAY(p_fecha_inicio) DAY
                          ELSE p_fecha_inicio END;

    -- Spools pendientes: pulgadas de sus uniones vivas sin fecha de soldadura.
    DROP TEMPORARY TABLE IF EXISTS tmp_cr_tramos;
    CREATE TEMPORARY TABLE tmp_cr_tramos (id_tramo INT PRIMARY KEY, id_isometrico INT, cod_isometrico VARCHAR(255), cod_tramo VARCHAR(255),
                                          cod_unidad VARCHAR(255), total_pulg DECIMAL(18,4), fecha_fabricable DATE, orden INT, idx INT);
    INSERT INTO tmp_cr_tramos (id_tramo, id_isometrico, cod_isometrico, cod_tramo, cod_unidad, total_pulg)
    SELECT t.id_tramo, i.id_isometrico, i.cod_isometrico, t.cod_tramo, MAX(ru.cod_unidad),
           SUM(IFNULL(dia.diametro_centesimal, 0))
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_asunto
      JOIN gstpr_wm_uniones u ON u.id_tramo = t.id_tramo AND u.f_eliminar IS NULL AND u.f_anular IS NULL
      LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
      LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
      LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
      LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
      LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
     WHERE t.f_eliminar IS NULL AND UPPER(TRIM(t.cod_tramo)) <> 'SP00'
       AND (p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1)
     GROUP BY t.id_tramo, i.id_isometrico, i.cod_isometrico, t.cod_tramo;

    -- Fecha fabricable por isométrico: con restricción de zona liberada, la primera fecha de
    -- liberación (etapas 22-25) de sus tramos; sin restricción, el inicio.
    UPDATE tmp_cr_tramos c
      LEFT JOIN (SELECT t.id_isometrico, MIN(DATE(f.f_etapa)) AS f_lib
                   FROM DodoM_tramos_fechas_datos f
                   JOIN gstpr_wm_tramos t ON t.id_tramo = f.id_tramo AND t.f_eliminar IS NULL
                  WHERE f.f_eliminar IS NULL AND f.id_etapa_produccion IN (22, 23, 24, 25)
                  GROUP BY t.id_isometrico) l ON l.id_isometrico = c.id_isometrico
       SET c.fecha_fabricable = IF(UPPER(IFNULL(p_zona_liberada, 'NO')) = 'SI', GREATEST(l.f_lib, p_fecha_inicio), p_fecha_inicio);

    SELECT IFNULL(SUM(total_pulg), 0) INTO v_total_pulg FROM tmp_cr_tramos WHERE fecha_fabricable IS NOT NULL;

    -- Soportes pendientes (sin fecha de soldadura, etapa 5) de esos tramos, por tipo.
    DROP TEMPORARY TABLE IF EXISTS tmp_cr_sop;
    CREATE TEMPORARY TABLE tmp_cr_sop (id_soporte INT PRIMARY KEY, id_tramo INT, id_isometrico INT, cod_isometrico VARCHAR(255),
                                       Kg_sop DECIMAL(18,4), orden INT, idx INT);
    INSERT INTO tmp_cr_sop (id_soporte, id_tramo, id_isometrico, cod_isometrico, Kg_sop)
    SELECT s.id_soporte, s.id_tramo, c.id_isometrico, c.cod_isometrico, IFNULL(s.peso, 0)
      FROM DodoM_soportes s
      JOIN tmp_cr_tramos c ON c.id_tramo = s.id_tramo
      LEFT JOIN DodoM_soportes_fechas_datos fs ON fs.id_soporte = s.id_soporte AND fs.f_eliminar IS NULL AND fs.id_soporte_fechas = 5
     WHERE s.f_eliminar IS NULL AND fs.id_soporte IS NULL
       AND (UPPER(IFNULL(p_tipo_soporte, 'T')) = 'T'
            OR (UPPER(p_tipo_soporte) = 'P' AND s.id_tipo_soporte = 1)
            OR (UPPER(p_tipo_soporte) = 'S' AND s.id_tipo_soporte = 2));
    SELECT IFNULL(SUM(Kg_sop), 0) INTO v_total_kg FROM tmp_cr_sop;

    -- Periodos.
    IF IFNULL(p_punto_fijo, 0) = 1 THEN
        SET v_cap_pulg = GREATEST(v_total_pulg * v_rs, 0.0001);
        SET v_cap_kg = GREATEST(v_total_kg * v_rk, 0.0001);
        SET v_n = LEAST(GREATEST(CEIL(1 / v_rs), CEIL(1 / v_rk), 1), 520);
    ELSE
        SET v_fin = IFNULL(p_fecha_fin, p_fecha_inicio);
        SET v_n = GREATEST(1, CASE v_tp WHEN 'M' THEN TIMESTAMPDIFF(MONTH, v_ini, v_fin) + 1
                                        WHEN 'S' THEN FLOOR(DATEDIFF(v_fin, v_ini) / 7) + 1
                                        ELSE DATEDIFF(v_fin, v_ini) + 1 END);
        SET v_n = LEAST(v_n, 3660);
        SET v_cap_pulg = GREATEST(v_total_pulg * v_rs / v_n, 0.0001);
        SET v_cap_kg = GREATEST(v_total_kg * v_rk / v_n, 0.0001);
    END IF;
    DROP TEMPORARY TABLE IF EXISTS tmp_cr_per;
    CREATE TEMPORARY TABLE tmp_cr_per (idx INT PRIMARY KEY, periodo VARCHAR(10), fecha_ini DATE, fecha_fin DATE);
    SET v_i = 0;
    WHILE v_i < v_n DO
        INSERT INTO tmp_cr_per (idx, fecha_ini, fecha_fin)
        SELECT v_i, d, CASE v_tp WHEN 'M' THEN LAST_DAY(d) WHEN 'S' THEN d + INTERVAL 6 DAY ELSE d END
          FROM (SELECT CASE v_tp WHEN 'M' THEN v_ini + INTERVAL v_i MONTH WHEN 'S' THEN v_ini + INTERVAL (7 * v_i) DAY
                                 ELSE v_ini + INTERVAL v_i DAY END AS d) z;
        SET v_i = v_i + 1;
    END WHILE;
    UPDATE tmp_cr_per SET periodo = CASE v_tp WHEN 'M' THEN DATE_FORMAT(fecha_ini, '%Y-%m')
                                              WHEN 'S' THEN DATE_FORMAT(fecha_ini, '%x-%v')
                                              ELSE DATE_FORMAT(fecha_ini, '%Y-%m-%d') END;

    -- Orden de ejecución: con continuidad, los spools de un isométrico seguidos.
    UPDATE tmp_cr_tramos c
      JOIN (SELECT id_tramo,
                   ROW_NUMBER() OVER (ORDER BY fecha_fabricable,
                                               IF(UPPER(IFNULL(p_continuidad, 'CON')) = 'CON', cod_isometrico, ''),
                                               id_tramo) AS rn
              FROM tmp_cr_tramos WHERE fecha_fabricable IS NOT NULL) o ON o.id_tramo = c.id_tramo
       SET c.orden = o.rn;
    UPDATE tmp_cr_tramos c
      JOIN (SELECT id_tramo, SUM(total_pulg) OVER (ORDER BY orden) - total_pulg AS acum
              FROM tmp_cr_tramos WHERE orden IS NOT NULL) a ON a.id_tramo = c.id_tramo
       SET c.idx = GREATEST(FLOOR(a.acum / v_cap_pulg),
                            IFNULL((SELECT MIN(pp.idx) FROM tmp_cr_per pp WHERE pp.fecha_fin >= c.fecha_fabricable), v_n));
    UPDATE tmp_cr_tramos SET idx = NULL WHERE idx >= v_n;

    IF UPPER(IFNULL(p_soportes_en_tramo, 'NO')) = 'SI' THEN
        UPDATE tmp_cr_sop s JOIN tmp_cr_tramos c ON c.id_tramo = s.id_tramo SET s.idx = c.idx;
    ELSE
        UPDATE tmp_cr_sop s
          JOIN (SELECT x.id_soporte, SUM(x.Kg_sop) OVER (ORDER BY IFNULL(c.orden, 999999999), x.id_soporte) - x.Kg_sop AS acum
                  FROM tmp_cr_sop x JOIN tmp_cr_tramos c ON c.id_tramo = x.id_tramo) a ON a.id_soporte = s.id_soporte
           SET s.idx = FLOOR(a.acum / v_cap_kg);
        UPDATE tmp_cr_sop SET idx = NULL WHERE idx >= v_n;
    END IF;

    -- 0 parámetros
    SELECT p_asunto AS id_asunto, p_fecha_inicio AS fecha_inicio, p_fecha_fin AS fecha_fin, p_ratio_spool AS ratio_spool,
           p_ratio_soportes AS ratio_soportes, v_tp AS tipo_periodo, p_tipo_soporte AS tipo_soporte, p_continuidad AS continuidad,
           p_soportes_en_tramo AS soportes_en_tramo, p_zona_liberada AS zona_liberada, IF(IFNULL(p_punto_fijo, 0) = 1, 'SI', 'NO') AS punto_fijo,
           v_n AS num_periodos, v_total_pulg AS total_pulg, v_total_kg AS total_kg, v_cap_pulg AS capacidad_pulg, v_cap_kg AS capacidad_kg;
    -- 1 isométricos
    SELECT c.id_isometrico, c.cod_isometrico, MAX(c.cod_unidad) AS cod_unidad, COUNT(*) AS total_tramos,
           CAST(SUM(c.total_pulg) AS DECIMAL(18,4)) AS total_pulg,
           CAST(IFNULL((SELECT SUM(s.Kg_sop) FROM tmp_cr_sop s WHERE s.id_isometrico = c.id_isometrico), 0) AS DECIMAL(18,4)) AS kg
      FROM tmp_cr_tramos c GROUP BY c.id_isometrico, c.cod_isometrico ORDER BY c.cod_isometrico;
    -- 2 tramos
    SELECT id_tramo, id_isometrico, cod_isometrico, cod_tramo, cod_unidad, CAST(total_pulg AS DECIMAL(18,4)) AS total_pulg, orden
      FROM tmp_cr_tramos ORDER BY IFNULL(orden, 999999999), id_tramo;
    -- 3 soportes
    SELECT id_soporte, id_tramo, id_isometrico, cod_isometrico, CAST(Kg_sop AS DECIMAL(18,4)) AS Kg_sop FROM tmp_cr_sop ORDER BY id_soporte;
    -- 4 liberación isométricos
    SELECT id_isometrico, cod_isometrico, MIN(fecha_fabricable) AS fecha_fabricable
      FROM tmp_cr_tramos GROUP BY id_isometrico, cod_isometrico ORDER BY cod_isometrico;
    -- 5 periodos
    SELECT idx, periodo, fecha_ini, fecha_fin, CAST(v_cap_pulg AS DECIMAL(18,4)) AS capacidad_pulg, CAST(v_cap_kg AS DECIMAL(18,4)) AS capacidad_kg
      FROM tmp_cr_per ORDER BY idx;
    -- 6 ejecución spools
    SELECT p.periodo, p.fecha_ini AS fecha, c.id_tramo, c.id_isometrico, c.cod_isometrico, c.cod_tramo, c.cod_unidad,
           CAST(c.total_pulg AS DECIMAL(18,4)) AS total_pulg
      FROM tmp_cr_tramos c JOIN tmp_cr_per p ON p.idx = c.idx ORDER BY p.idx, c.orden;
    -- 7 ejecución soportes
    SELECT p.periodo, p.fecha_ini AS fecha, s.id_soporte, s.id_tramo, s.id_isometrico, s.cod_isometrico,
           CAST(s.Kg_sop AS DECIMAL(18,4)) AS Kg_sop
      FROM tmp_cr_sop s JOIN tmp_cr_per p ON p.idx = s.idx ORDER BY p.idx, s.id_soporte;
    -- 8 ejecución isométricos (Gantt: id_isometrico × fecha_ejecucion)
    SELECT DISTINCT c.id_isometrico, c.cod_isometrico, p.fecha_ini AS fecha_ejecucion
      FROM tmp_cr_tramos c JOIN tmp_cr_per p ON p.idx = c.idx ORDER BY c.cod_isometrico, fecha_ejecucion;
    -- 9 resumen por periodo
    SELECT p.periodo, p.fecha_ini AS fecha,
           CAST(IFNULL((SELECT SUM(c.total_pulg) FROM tmp_cr_tramos c WHERE c.idx = p.idx), 0) AS DECIMAL(18,4)) AS total_pulg,
           CAST(IFNULL((SELECT SUM(s.Kg_sop) FROM tmp_cr_sop s WHERE s.idx = p.idx), 0) AS DECIMAL(18,4)) AS kg
      FROM tmp_cr_per p ORDER BY p.idx;
    -- 10 resumen por isométrico
    SELECT c.id_isometrico, c.cod_isometrico, MIN(p.fecha_ini) AS fecha_inicio, MAX(p.fecha_fin) AS fecha_fin,
           CAST(SUM(c.total_pulg) AS DECIMAL(18,4)) AS total_pulg
      FROM tmp_cr_tramos c JOIN tmp_cr_per p ON p.idx = c.idx GROUP BY c.id_isometrico, c.cod_isometrico ORDER BY fecha_inicio, c.cod_isometrico;
    -- 11 spools sin hueco en el horizonte
    SELECT id_tramo, id_isometrico, cod_isometrico, cod_tramo, CAST(total_pulg AS DECIMAL(18,4)) AS total_pulg, fecha_fabricable
      FROM tmp_cr_tramos WHERE idx IS NULL ORDER BY cod_isometrico, cod_tramo;
    -- 12 soportes sin hueco
    SELECT id_soporte, id_tramo, id_isometrico, cod_isometrico, CAST(Kg_sop AS DECIMAL(18,4)) AS Kg_sop FROM tmp_cr_sop WHERE idx IS NULL ORDER BY id_soporte;
    -- 13 horizontal: una fila con una columna pulg_<periodo> por periodo
    SELECT GROUP_CONCAT(CONCAT('CAST(IFNULL(SUM(IF(c.idx = ', p.idx, ', c.total_pulg, 0)), 0) AS DECIMAL(18,4)) AS `pulg_', p.periodo, '`')
                        ORDER BY p.idx SEPARATOR ', ')
      INTO v_cols FROM tmp_cr_per p;
    SET @cr_sql = CONCAT('SELECT ', IFNULL(v_cols, '0 AS pulg_'), ' FROM tmp_cr_tramos c');
    PREPARE st_cr FROM @cr_sql;
    EXECUTE st_cr;
    DEALLOCATE PREPARE st_cr;

    DROP TEMPORARY TABLE IF EXISTS tmp_cr_per;
    DROP TEMPORARY TABLE IF EXISTS tmp_cr_sop;
    DROP TEMPORARY TABLE IF EXISTS tmp_cr_tramos;
END $$

DROP PROCEDURE IF EXISTS cf_cronograma_isometricos_continuidad $$
CREATE PROCEDURE cf_cronograma_isometricos_continuidad(IN p_asunto INT, IN p_fecha_inicio DATE, IN p_fecha_fin DATE, IN p_ratio_spool DECIMAL(10,4),
                                                       IN p_ratio_soportes DECIMAL(10,4), IN p_tipo_periodo VARCHAR(2), IN p_tipo_soporte VARCHAR(2),
                                                       IN p_continuidad VARCHAR(5), IN p_soportes_en_tramo VARCHAR(5), IN p_zona_liberada VARCHAR(5))
BEGIN
    CALL cf_cronograma_calcular(p_asunto, p_fecha_inicio, p_fecha_fin, p_ratio_spool, p_ratio_soportes, p_tipo_periodo, p_tipo_soporte,
                                p_continuidad, p_soportes_en_tramo, p_zona_liberada, 0);
END $$

DROP PROCEDURE IF EXISTS cf_cronograma_isometricos_continuidad_punto_fijo $$
CREATE PROCEDURE cf_cronograma_isometricos_continuidad_punto_fijo(IN p_asunto INT, IN p_fecha_inicio DATE, IN p_fecha_fin DATE, IN p_ratio_spool DECIMAL(10,4),
                                                       IN p_ratio_soportes DECIMAL(10,4), IN p_tipo_periodo VARCHAR(2), IN p_tipo_soporte VARCHAR(2),
                                                       IN p_continuidad VARCHAR(5), IN p_soportes_en_tramo VARCHAR(5), IN p_zona_liberada VARCHAR(5))
BEGIN
    CALL cf_cronograma_calcular(p_asunto, p_fecha_inicio, p_fecha_fin, p_ratio_spool, p_ratio_soportes, p_tipo_periodo, p_tipo_soporte,
                                p_continuidad, p_soportes_en_tramo, p_zona_liberada, 1);
END $$

-- =============================================================================
-- HOMOLOGACIONES DE SOLDADORES Y WPS (HomologacionSoldadoresForm y asociados)
-- Cabecera: DodoM_HomologacionSoldadores (caduca a los 3 años de f_homologacion).
-- Capacidades: DodoM_HomologacionSoldadores_capacidad. Plantilla de capacidades del
-- WPS: gstpr_calidad_wps_capacidad_plantilla. Combinaciones WPS: DodoM_combinaciones_wps_hash
-- (NULL en especificación / tipo de unión / material = vale para todos).
-- Proceso normalizado: sin espacios, mayúsculas, 'AMBOS' = 'GTAW+SMAW', NULL = 'SMAW'.
-- =============================================================================

DROP FUNCTION IF EXISTS fn_homolog_norm_proceso $$
CREATE FUNCTION fn_homolog_norm_proceso(p VARCHAR(100)) RETURNS VARCHAR(100) DETERMINISTIC
BEGIN
    DECLARE v VARCHAR(100) DEFAULT REPLACE(REPLACE(UPPER(TRIM(IFNULL(p, ''))), ' ', ''), '-', '+');
    IF v = '' THEN RETURN 'SMAW'; END IF;
    IF v IN ('AMBOS', 'SMAW+GTAW') THEN RETURN 'GTAW+SMAW'; END IF;
    RETURN v;
END $$

-- Catálogos de la capacidad: tipo PROCESO / APORTE / ORIGEN / LIMITE con codigo y orden.
DROP PROCEDURE IF EXISTS sp_homolog_catalogos $$
CREATE PROCEDURE sp_homolog_catalogos()
BEGIN
    SELECT 'PROCESO' AS tipo, 'SMAW' AS codigo, 'Electrodo revestido' AS descripcion, 1 AS orden
    UNION ALL SELECT 'PROCESO', 'GTAW', 'TIG', 2
    UNION ALL SELECT 'PROCESO', 'GTAW+SMAW', 'TIG raíz + electrodo', 3
    UNION ALL SELECT 'PROCESO', 'GMAW', 'MIG/MAG', 4
    UNION ALL SELECT 'PROCESO', 'FCAW', 'Hilo tubular', 5
    UNION ALL SELECT 'APORTE', 'ELECTRODO', 'Electrodo', 1
    UNION ALL SELECT 'APORTE', 'VARILLA', 'Varilla', 2
    UNION ALL SELECT 'APORTE', 'VARILLA+ELECTRODO', 'Varilla y electrodo', 3
    UNION ALL SELECT 'APORTE', 'HILO', 'Hilo', 4
    UNION ALL SELECT 'ORIGEN', 'MANUAL', 'Alta manual', 1
    UNION ALL SELECT 'ORIGEN', 'WPS', 'Copiada de la plantilla del WPS', 2
    UNION ALL SELECT 'LIMITE', 'SIN_LIMITE', 'Cualquier espesor', 1
    UNION ALL SELECT 'LIMITE', 'RANGO', 'Entre mínimo y máximo', 2
    UNION ALL SELECT 'LIMITE', 'MINIMO', 'Desde el mínimo', 3
    UNION ALL SELECT 'LIMITE', 'MAXIMO', 'Hasta el máximo', 4
    UNION ALL SELECT 'LIMITE', 'EXACTO', 'Espesor exacto', 5;
END $$

-- Catálogos de combinaciones: ESPEC / TIPO_UNION / MATERIAL (id, codigo).
DROP PROCEDURE IF EXISTS sp_homolog_hash_catalogos $$
CREATE PROCEDURE sp_homolog_hash_catalogos()
BEGIN
    SELECT 'ESPEC' AS tipo, e.id_especificacion AS id, e.cod_especificacion AS codigo
      FROM gstpr_wm_uniones_especificacion e
    UNION ALL
    SELECT 'TIPO_UNION', t.id_tipo_union, t.tipo_union FROM gstpr_iso_tipo_union t
    UNION ALL
    SELECT 'MATERIAL', m.id_material, m.material FROM gstpr_iso_material m
    ORDER BY tipo, codigo;
END $$

-- Material base / de aporte por texto (vacío = todos).
DROP PROCEDURE IF EXISTS sp_homolog_material_base_buscar $$
CREATE PROCEDURE sp_homolog_material_base_buscar(IN p_texto VARCHAR(255))
BEGIN
    DECLARE v VARCHAR(255) DEFAULT TRIM(IFNULL(p_texto, ''));
    SELECT mb.id_material_base, mb.material_base, mb.f_number, mb.p_number
      FROM gstpr_calidad_material_base mb
     WHERE mb.f_eliminar IS NULL
       AND (v = '' OR mb.material_base LIKE CONCAT('%', v, '%') OR CAST(mb.id_material_base AS CHAR) = v
            OR IFNULL(mb.f_number, '') LIKE CONCAT('%', v, '%'))
     ORDER BY mb.material_base;
END $$

-- Lista de homologaciones (filtros opcionales por empleado, WPS y texto).
DROP PROCEDURE IF EXISTS sp_homolog_listar $$
CREATE PROCEDURE sp_homolog_listar(IN p_cod_empleado INT, IN p_solo_vigentes TINYINT, IN p_id_wps INT, IN p_filtro VARCHAR(255))
BEGIN
    DECLARE v VARCHAR(255) DEFAULT TRIM(IFNULL(p_filtro, ''));
    SELECT * FROM (
        SELECT h.id_homologacion, h.cod_empleado,
               TRIM(CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellidos, ''))) AS nombre_empleado,
               e.cod_soldador, e.cod_soldador_Portugal AS cod_sold_portugal,
               h.id_wps, w.procedimiento AS wps, w.procedimiento AS procedimiento_wps, w.wps_portugal,
               h.f_homologacion, DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) AS f_caducidad,
               IF(h.f_homologacion IS NOT NULL AND DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) >= CURDATE(), 1, 0) AS is_vigente,
               (SELECT COUNT(*) FROM DodoM_HomologacionSoldadores_capacidad c
                 WHERE c.id_homologacion = h.id_homologacion AND c.f_eliminar IS NULL AND c.is_activa = 1) AS num_capacidades
          FROM DodoM_HomologacionSoldadores h
          LEFT JOIN empleados e ON e.cod_empleado = h.cod_empleado
          LEFT JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps
         WHERE h.f_eliminar IS NULL
           AND (p_cod_empleado IS NULL OR h.cod_empleado = p_cod_empleado)
           AND (p_id_wps IS NULL OR h.id_wps = p_id_wps)) x
     WHERE (IFNULL(p_solo_vigentes, 0) = 0 OR x.is_vigente = 1)
       AND (v = '' OR x.nombre_empleado LIKE CONCAT('%', v, '%') OR CAST(x.cod_empleado AS CHAR) = v
            OR IFNULL(x.cod_soldador, '') LIKE CONCAT('%', v, '%') OR IFNULL(x.wps, '') LIKE CONCAT('%', v, '%')
            OR IFNULL(x.wps_portugal, '') LIKE CONCAT('%', v, '%'))
     ORDER BY x.nombre_empleado, x.f_homologacion DESC;
END $$

DROP PROCEDURE IF EXISTS sp_homolog_capacidades_listar $$
CREATE PROCEDURE sp_homolog_capacidades_listar(IN p_id_homologacion INT)
BEGIN
    SELECT c.id_capacidad, c.id_homologacion, c.proceso, c.tipo_aporte, c.origen, c.tipo_limite_espesor,
           c.p_number, c.f_number, c.espesor_mm_min, c.espesor_mm_max, c.espesor_mm_exacto,
           c.is_activa, c.comentario, c.id_wps_origen, c.f_crear, c.e_crear
      FROM DodoM_HomologacionSoldadores_capacidad c
     WHERE c.id_homologacion = p_id_homologacion AND c.f_eliminar IS NULL
     ORDER BY c.is_activa DESC, c.proceso, c.id_capacidad;
END $$

-- Alta (p_id_capacidad NULL) o modificación; devuelve ok, mensaje, id_capacidad.
DROP PROCEDURE IF EXISTS sp_homolog_capacidad_guardar $$
CREATE PROCEDURE sp_homolog_capacidad_guardar(IN p_id_capacidad BIGINT, IN p_id_homologacion INT, IN p_proceso VARCHAR(50),
                                              IN p_tipo_aporte VARCHAR(50), IN p_origen VARCHAR(20), IN p_tipo_limite VARCHAR(20),
                                              IN p_p_number VARCHAR(50), IN p_f_number VARCHAR(50), IN p_esp_min DECIMAL(10,3),
                                              IN p_esp_max DECIMAL(10,3), IN p_esp_exacto DECIMAL(10,3), IN p_is_activa TINYINT,
                                              IN p_comentario VARCHAR(500), IN p_id_wps_origen INT, IN p_e_crear VARCHAR(50))
proc: BEGIN
    DECLARE v_lim VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(p_tipo_limite, 'SIN_LIMITE')));
    DECLARE v_id BIGINT DEFAULT p_id_capacidad;
    IF NOT EXISTS (SELECT 1 FROM DodoM_HomologacionSoldadores WHERE id_homologacion = p_id_homologacion AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'La homologación no existe o está dada de baja.' AS mensaje, NULL AS id_capacidad; LEAVE proc;
    END IF;
    IF IFNULL(TRIM(p_proceso), '') = '' OR IFNULL(TRIM(p_tipo_aporte), '') = '' THEN
        SELECT 0 AS ok, 'Proceso y tipo de aporte son obligatorios.' AS mensaje, NULL AS id_capacidad; LEAVE proc;
    END IF;
    IF v_lim = 'RANGO' AND (p_esp_min IS NULL OR p_esp_max IS NULL OR p_esp_min > p_esp_max) THEN
        SELECT 0 AS ok, 'Rango de espesor incorrecto: indique mínimo <= máximo.' AS mensaje, NULL AS id_capacidad; LEAVE proc;
    END IF;
    IF (v_lim = 'MINIMO' AND p_esp_min IS NULL) OR (v_lim = 'MAXIMO' AND p_esp_max IS NULL) OR (v_lim = 'EXACTO' AND p_esp_exacto IS NULL) THEN
        SELECT 0 AS ok, CONCAT('Falta el espesor para el límite ', v_lim, '.') AS mensaje, NULL AS id_capacidad; LEAVE proc;
    END IF;
    IF v_id IS NULL OR v_id <= 0 THEN
        INSERT INTO DodoM_HomologacionSoldadores_capacidad (id_homologacion, proceso, tipo_aporte, origen, tipo_limite_espesor, p_number, f_number,
                    espesor_mm_min, espesor_mm_max, espesor_mm_exacto, is_activa, comentario, id_wps_origen, f_crear, e_crear)
        VALUES (p_id_homologacion, fn_homolog_norm_proceso(p_proceso), UPPER(TRIM(p_tipo_aporte)), UPPER(TRIM(IFNULL(p_origen, 'MANUAL'))), v_lim,
                p_p_number, p_f_number, p_esp_min, p_esp_max, p_esp_exacto, IFNULL(p_is_activa, 1), p_comentario, p_id_wps_origen, NOW(), p_e_crear);
        SET v_id = LAST_INSERT_ID();
        SELECT 1 AS ok, 'Capacidad creada.' AS mensaje, v_id AS id_capacidad;
    ELSE
        UPDATE DodoM_HomologacionSoldadores_capacidad
           SET proceso = fn_homolog_norm_proceso(p_proceso), tipo_aporte = UPPER(TRIM(p_tipo_aporte)), origen = UPPER(TRIM(IFNULL(p_origen, 'MANUAL'))),
               tipo_limite_espesor = v_lim, p_number = p_p_number, f_number = p_f_number, espesor_mm_min = p_esp_min,
               espesor_mm_max = p_esp_max, espesor_mm_exacto = p_esp_exacto, is_activa = IFNULL(p_is_activa, 1),
               comentario = p_comentario, id_wps_origen = IFNULL(p_id_wps_origen, id_wps_origen), f_mod = NOW(), e_mod = p_e_crear
         WHERE id_capacidad = v_id AND id_homologacion = p_id_homologacion AND f_eliminar IS NULL;
        IF ROW_COUNT() = 0 AND NOT EXISTS (SELECT 1 FROM DodoM_HomologacionSoldadores_capacidad WHERE id_capacidad = v_id AND id_homologacion = p_id_homologacion AND f_eliminar IS NULL) THEN
            SELECT 0 AS ok, 'La capacidad no existe en esta homologación.' AS mensaje, v_id AS id_capacidad;
        ELSE
            SELECT 1 AS ok, 'Capacidad guardada.' AS mensaje, v_id AS id_capacidad;
        END IF;
    END IF;
END $$

DROP PROCEDURE IF EXISTS sp_homolog_capacidad_baja $$
CREATE PROCEDURE sp_homolog_capacidad_baja(IN p_id_capacidad BIGINT, IN p_e_eliminar VARCHAR(50))
BEGIN
    UPDATE DodoM_HomologacionSoldadores_capacidad SET f_eliminar = NOW(), e_eliminar = p_e_eliminar, is_activa = 0
     WHERE id_capacidad = p_id_capacidad AND f_eliminar IS NULL;
    SELECT IF(ROW_COUNT() > 0, 1, 0) AS ok, IF(ROW_COUNT() > 0, 'Capacidad dada de baja.', 'La capacidad no existe o ya estaba de baja.') AS mensaje;
END $$

-- Capacidades activas de las homologaciones vigentes del empleado a la fecha.
DROP PROCEDURE IF EXISTS sp_homolog_capacidades_por_empleado $$
CREATE PROCEDURE sp_homolog_capacidades_por_empleado(IN p_cod_empleado INT, IN p_fecha DATE, IN p_solo_activas TINYINT)
BEGIN
    DECLARE v_f DATE DEFAULT IFNULL(p_fecha, CURDATE());
    SELECT h.id_homologacion, h.cod_empleado, h.id_wps, w.procedimiento AS wps, w.wps_portugal, h.f_homologacion,
           DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) AS f_caducidad,
           c.id_capacidad, c.proceso, c.tipo_aporte, c.origen, c.tipo_limite_espesor, c.p_number, c.f_number,
           c.espesor_mm_min, c.espesor_mm_max, c.espesor_mm_exacto, c.is_activa, c.comentario
      FROM DodoM_HomologacionSoldadores h
      JOIN DodoM_HomologacionSoldadores_capacidad c ON c.id_homologacion = h.id_homologacion AND c.f_eliminar IS NULL
      LEFT JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps
     WHERE h.cod_empleado = p_cod_empleado AND h.f_eliminar IS NULL
       AND h.f_homologacion <= v_f AND DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) >= v_f
       AND (IFNULL(p_solo_activas, 1) = 0 OR c.is_activa = 1)
     ORDER BY h.f_homologacion DESC, c.proceso;
END $$

-- ---------------------------------------------------------------- WPS
DROP PROCEDURE IF EXISTS sp_homolog_wps_buscar $$
CREATE PROCEDURE sp_homolog_wps_buscar(IN p_texto VARCHAR(255))
BEGIN
    DECLARE v VARCHAR(255) DEFAULT TRIM(IFNULL(p_texto, ''));
    SELECT w.id_wps, w.procedimiento AS wps, w.wps_portugal,
           (SELECT COUNT(*) FROM DodoM_combinaciones_wps_hash h WHERE h.id_wps = w.id_wps AND h.f_eliminar IS NULL) AS num_hash
      FROM gstpr_calidad_wps w
     WHERE w.f_eliminar IS NULL
       AND (v = '' OR w.procedimiento LIKE CONCAT('%', v, '%') OR IFNULL(w.wps_portugal, '') LIKE CONCAT('%', v, '%')
            OR CAST(w.id_wps AS CHAR) = v)
     ORDER BY w.procedimiento;
END $$

-- Resuelve un WPS por ID, PROCEDIMIENTO o PORTUGAL; ok=0 si no hay o hay varios.
DROP PROCEDURE IF EXISTS sp_homolog_wps_resolver $$
CREATE PROCEDURE sp_homolog_wps_resolver(IN p_criterio VARCHAR(20), IN p_valor VARCHAR(255))
BEGIN
    DECLARE v_c VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(p_criterio, 'ID')));
    DECLARE v VARCHAR(255) DEFAULT TRIM(IFNULL(p_valor, ''));
    DECLARE v_n INT DEFAULT 0;
    SELECT COUNT(*) INTO v_n FROM gstpr_calidad_wps w
     WHERE w.f_eliminar IS NULL
       AND ((v_c = 'ID' AND CAST(w.id_wps AS CHAR) = v)
         OR (v_c = 'PROCEDIMIENTO' AND UPPER(TRIM(w.procedimiento)) = UPPER(v))
         OR (v_c = 'PORTUGAL' AND UPPER(TRIM(w.wps_portugal)) = UPPER(v)));
    IF v_n = 1 THEN
        SELECT 1 AS ok, 'WPS encontrado.' AS mensaje, w.id_wps, w.procedimiento AS wps, w.wps_portugal
          FROM gstpr_calidad_wps w
         WHERE w.f_eliminar IS NULL
           AND ((v_c = 'ID' AND CAST(w.id_wps AS CHAR) = v)
             OR (v_c = 'PROCEDIMIENTO' AND UPPER(TRIM(w.procedimiento)) = UPPER(v))
             OR (v_c = 'PORTUGAL' AND UPPER(TRIM(w.wps_portugal)) = UPPER(v)));
    ELSE
        SELECT 0 AS ok, IF(v_n = 0, CONCAT('No existe WPS con ', LOWER(v_c), ' "', v, '".'),
                           CONCAT('Hay ', v_n, ' WPS con ', LOWER(v_c), ' "', v, '"; use el id.')) AS mensaje,
               NULL AS id_wps, NULL AS wps, NULL AS wps_portugal;
    END IF;
END $$

-- Detalle del WPS con nº de combinaciones y aviso si faltan datos.
DROP PROCEDURE IF EXISTS sp_homolog_wps_detalle $$
CREATE PROCEDURE sp_homolog_wps_detalle(IN p_id_wps INT)
BEGIN
    SELECT w.id_wps, w.procedimiento AS wps, w.wps_portugal, w.espesor1, w.espesor2, IFNULL(w.e_todos, 0) AS e_todos,
           w.metal_aportacion_varilla, w.metal_aportacion_electrodo,
           b1.material_base AS aporte_varilla_texto, b2.material_base AS aporte_electrodo_texto,
           (SELECT COUNT(*) FROM DodoM_combinaciones_wps_hash h WHERE h.id_wps = w.id_wps AND h.f_eliminar IS NULL) AS num_hash,
           (SELECT COUNT(*) FROM gstpr_calidad_wps_capacidad_plantilla pl WHERE pl.id_wps = w.id_wps AND pl.f_eliminar IS NULL) AS num_plantilla,
           TRIM(CONCAT_WS(' ',
               IF(IFNULL(w.e_todos, 0) = 0 AND w.espesor1 IS NULL AND w.espesor2 IS NULL, 'Faltan espesores.', NULL),
               IF(IFNULL(w.metal_aportacion_varilla, 0) = 0 AND IFNULL(w.metal_aportacion_electrodo, 0) = 0, 'Falta material de aporte.', NULL))) AS aviso_incompleto
      FROM gstpr_calidad_wps w
      LEFT JOIN gstpr_calidad_material_base b1 ON b1.id_material_base = w.metal_aportacion_varilla
      LEFT JOIN gstpr_calidad_material_base b2 ON b2.id_material_base = w.metal_aportacion_electrodo
     WHERE w.id_wps = p_id_wps AND w.f_eliminar IS NULL;
END $$

DROP PROCEDURE IF EXISTS sp_homolog_wps_guardar $$
CREATE PROCEDURE sp_homolog_wps_guardar(IN p_id_wps INT, IN p_procedimiento VARCHAR(255), IN p_wps_portugal VARCHAR(255), IN p_e_todos TINYINT,
                                        IN p_espesor1 DECIMAL(10,3), IN p_espesor2 DECIMAL(10,3), IN p_varilla INT, IN p_electrodo INT,
                                        IN p_e_mod VARCHAR(50))
proc: BEGIN
    IF NOT EXISTS (SELECT 1 FROM gstpr_calidad_wps WHERE id_wps = p_id_wps AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'El WPS no existe.' AS mensaje; LEAVE proc;
    END IF;
    IF TRIM(IFNULL(p_procedimiento, '')) = '' THEN
        SELECT 0 AS ok, 'El procedimiento es obligatorio.' AS mensaje; LEAVE proc;
    END IF;
    IF EXISTS (SELECT 1 FROM gstpr_calidad_wps WHERE id_wps <> p_id_wps AND f_eliminar IS NULL
                AND UPPER(TRIM(procedimiento)) = UPPER(TRIM(p_procedimiento))) THEN
        SELECT 0 AS ok, 'Ya existe otro WPS con ese procedimiento.' AS mensaje; LEAVE proc;
    END IF;
    IF IFNULL(p_e_todos, 0) = 0 AND p_espesor1 IS NOT NULL AND p_espesor2 IS NOT NULL AND p_espesor1 > p_espesor2 THEN
        SELECT 0 AS ok, 'El espesor 1 no puede ser mayor que el espesor 2.' AS mensaje; LEAVE proc;
    END IF;
    UPDATE gstpr_calidad_wps
       SET procedimiento = TRIM(p_procedimiento), wps_portugal = NULLIF(TRIM(IFNULL(p_wps_portugal, '')), ''),
           e_todos = IFNULL(p_e_todos, 0), espesor1 = p_espesor1, espesor2 = p_espesor2,
           metal_aportacion_varilla = p_varilla, metal_aportacion_electrodo = p_electrodo,
           f_mod = NOW(), e_mod = p_e_mod
     WHERE id_wps = p_id_wps;
    SELECT 1 AS ok, 'WPS guardado.' AS mensaje;
END $$

-- Genera (REEMPLAZAR) la plantilla de capacidades del WPS: una por proceso de sus
-- combinaciones activas, con el aporte y los espesores del WPS.
DROP PROCEDURE IF EXISTS sp_generar_wps_capacidad_plantilla $$
CREATE PROCEDURE sp_generar_wps_capacidad_plantilla(IN p_id_wps INT, IN p_e_crear VARCHAR(50), IN p_modo VARCHAR(20))
proc: BEGIN
    DECLARE v_n INT DEFAULT 0;
    IF NOT EXISTS (SELECT 1 FROM gstpr_calidad_wps WHERE id_wps = p_id_wps AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'El WPS no existe.' AS mensaje, 0 AS filas; LEAVE proc;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM DodoM_combinaciones_wps_hash WHERE id_wps = p_id_wps AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'El WPS no tiene combinaciones activas.' AS mensaje, 0 AS filas; LEAVE proc;
    END IF;
    IF UPPER(IFNULL(p_modo, 'REEMPLAZAR')) = 'REEMPLAZAR' THEN
        UPDATE gstpr_calidad_wps_capacidad_plantilla SET f_eliminar = NOW(), e_eliminar = p_e_crear
         WHERE id_wps = p_id_wps AND f_eliminar IS NULL;
    END IF;
    INSERT INTO gstpr_calidad_wps_capacidad_plantilla (id_wps, proceso, tipo_aporte, tipo_limite_espesor, p_number, f_number,
                                                       espesor_mm_min, espesor_mm_max, espesor_mm_exacto, f_crear, e_crear)
    SELECT DISTINCT w.id_wps, fn_homolog_norm_proceso(h.proceso_soldadura),
           CASE WHEN IFNULL(w.metal_aportacion_varilla, 0) > 0 AND IFNULL(w.metal_aportacion_electrodo, 0) > 0 THEN 'VARILLA+ELECTRODO'
                WHEN IFNULL(w.metal_aportacion_varilla, 0) > 0 THEN 'VARILLA' ELSE 'ELECTRODO' END,
           CASE WHEN IFNULL(w.e_todos, 0) = 1 OR (w.espesor1 IS NULL AND w.espesor2 IS NULL) THEN 'SIN_LIMITE'
                WHEN w.espesor1 IS NOT NULL AND w.espesor2 IS NOT NULL THEN 'RANGO'
                WHEN w.espesor1 IS NOT NULL THEN 'MINIMO' ELSE 'MAXIMO' END,
           NULL, COALESCE(b2.f_number, b1.f_number),
           IF(IFNULL(w.e_todos, 0) = 1, NULL, w.espesor1), IF(IFNULL(w.e_todos, 0) = 1, NULL, w.espesor2), NULL, NOW(), p_e_crear
      FROM gstpr_calidad_wps w
      JOIN DodoM_combinaciones_wps_hash h ON h.id_wps = w.id_wps AND h.f_eliminar IS NULL
      LEFT JOIN gstpr_calidad_material_base b1 ON b1.id_material_base = w.metal_aportacion_varilla
      LEFT JOIN gstpr_calidad_material_base b2 ON b2.id_material_base = w.metal_aportacion_electrodo
     WHERE w.id_wps = p_id_wps
       AND NOT EXISTS (SELECT 1 FROM gstpr_calidad_wps_capacidad_plantilla x
                        WHERE x.id_wps = w.id_wps AND x.f_eliminar IS NULL AND x.proceso = fn_homolog_norm_proceso(h.proceso_soldadura));
    SET v_n = ROW_COUNT();
    SELECT 1 AS ok, CONCAT('Plantilla generada: ', v_n, ' capacidad(es).') AS mensaje, v_n AS filas;
END $$

-- Copia la plantilla del WPS a la homologación como capacidades de origen WPS.
DROP PROCEDURE IF EXISTS sp_copiar_plantilla_wps_a_homologacion $$
CREATE PROCEDURE sp_copiar_plantilla_wps_a_homologacion(IN p_id_homologacion INT, IN p_id_wps INT, IN p_e_crear VARCHAR(50), IN p_modo VARCHAR(20))
proc: BEGIN
    DECLARE v_n INT DEFAULT 0;
    IF NOT EXISTS (SELECT 1 FROM DodoM_HomologacionSoldadores WHERE id_homologacion = p_id_homologacion AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'La homologación no existe.' AS mensaje, 0 AS filas; LEAVE proc;
    END IF;
    IF UPPER(IFNULL(p_modo, 'REEMPLAZAR')) = 'REEMPLAZAR' THEN
        UPDATE DodoM_HomologacionSoldadores_capacidad SET f_eliminar = NOW(), e_eliminar = p_e_crear, is_activa = 0
         WHERE id_homologacion = p_id_homologacion AND f_eliminar IS NULL AND origen = 'WPS';
    END IF;
    INSERT INTO DodoM_HomologacionSoldadores_capacidad (id_homologacion, proceso, tipo_aporte, origen, tipo_limite_espesor, p_number, f_number,
                espesor_mm_min, espesor_mm_max, espesor_mm_exacto, is_activa, comentario, id_wps_origen, f_crear, e_crear)
    SELECT p_id_homologacion, pl.proceso, pl.tipo_aporte, 'WPS', pl.tipo_limite_espesor, pl.p_number, pl.f_number,
           pl.espesor_mm_min, pl.espesor_mm_max, pl.espesor_mm_exacto, 1, CONCAT('Plantilla WPS ', p_id_wps), p_id_wps, NOW(), p_e_crear
      FROM gstpr_calidad_wps_capacidad_plantilla pl
     WHERE pl.id_wps = p_id_wps AND pl.f_eliminar IS NULL
       AND NOT EXISTS (SELECT 1 FROM DodoM_HomologacionSoldadores_capacidad c
                        WHERE c.id_homologacion = p_id_homologacion AND c.f_eliminar IS NULL AND c.origen = 'WPS' AND c.proceso = pl.proceso);
    SET v_n = ROW_COUNT();
    SELECT 1 AS ok, CONCAT('Copiadas ', v_n, ' capacidad(es).') AS mensaje, v_n AS filas;
END $$

-- ---------------------------------------------------------------- combinaciones WPS
DROP PROCEDURE IF EXISTS sp_homolog_wps_hash_listar $$
CREATE PROCEDURE sp_homolog_wps_hash_listar(IN p_id_wps INT)
BEGIN
    SELECT h.id_combinacion_wps_hash, h.id_wps, h.id_especificacion, e.cod_especificacion, h.id_tipo_union, t.tipo_union,
           h.id_materiales, m.material, fn_homolog_norm_proceso(h.proceso_soldadura) AS proceso_soldadura,
           h.comentario, h.f_crear, h.e_crear
      FROM DodoM_combinaciones_wps_hash h
      LEFT JOIN gstpr_wm_uniones_especificacion e ON e.id_especificacion = h.id_especificacion
      LEFT JOIN gstpr_iso_tipo_union t ON t.id_tipo_union = h.id_tipo_union
      LEFT JOIN gstpr_iso_material m ON m.id_material = h.id_materiales
     WHERE h.id_wps = p_id_wps AND h.f_eliminar IS NULL
     ORDER BY e.cod_especificacion, t.tipo_union, m.material, proceso_soldadura;
END $$

-- INSERT: alta (reactiva si estaba de baja); UPDATE: confirma una clave ya existente.
DROP PROCEDURE IF EXISTS sp_homolog_wps_hash_upsert $$
CREATE PROCEDURE sp_homolog_wps_hash_upsert(IN p_id_wps INT, IN p_id_especificacion INT, IN p_id_tipo_union INT, IN p_id_materiales INT,
                                            IN p_proceso VARCHAR(50), IN p_comentario VARCHAR(500), IN p_e_crear VARCHAR(50), IN p_modo VARCHAR(10))
proc: BEGIN
    DECLARE v_proc VARCHAR(50) DEFAULT fn_homolog_norm_proceso(p_proceso);
    DECLARE v_id INT;
    DECLARE v_baja INT;
    IF NOT EXISTS (SELECT 1 FROM gstpr_calidad_wps WHERE id_wps = p_id_wps AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'El WPS no existe.' AS mensaje, 0 AS ya_existe; LEAVE proc;
    END IF;
    SELECT id_combinacion_wps_hash INTO v_id FROM DodoM_combinaciones_wps_hash
     WHERE id_wps = p_id_wps AND id_especificacion <=> p_id_especificacion AND id_tipo_union <=> p_id_tipo_union
       AND id_materiales <=> p_id_materiales AND fn_homolog_norm_proceso(proceso_soldadura) = v_proc AND f_eliminar IS NULL
     LIMIT 1;
    IF v_id IS NOT NULL THEN
        IF UPPER(IFNULL(p_modo, 'INSERT')) = 'UPDATE' THEN
            UPDATE DodoM_combinaciones_wps_hash SET comentario = IFNULL(p_comentario, comentario) WHERE id_combinacion_wps_hash = v_id;
            SELECT 1 AS ok, 'Combinación actualizada.' AS mensaje, 1 AS ya_existe, v_id AS id_combinacion_wps_hash;
        ELSE
            SELECT 0 AS ok, 'La combinación ya existe en este WPS.' AS mensaje, 1 AS ya_existe, v_id AS id_combinacion_wps_hash;
        END IF;
        LEAVE proc;
    END IF;
    SELECT id_combinacion_wps_hash INTO v_baja FROM DodoM_combinaciones_wps_hash
     WHERE id_wps = p_id_wps AND id_especificacion <=> p_id_especificacion AND id_tipo_union <=> p_id_tipo_union
       AND id_materiales <=> p_id_materiales AND fn_homolog_norm_proceso(proceso_soldadura) = v_proc AND f_eliminar IS NOT NULL
     ORDER BY f_eliminar DESC LIMIT 1;
    IF v_baja IS NOT NULL THEN
        UPDATE DodoM_combinaciones_wps_hash SET f_eliminar = NULL, e_eliminar = NULL, comentario = IFNULL(p_comentario, comentario),
               f_crear = NOW(), e_crear = p_e_crear
         WHERE id_combinacion_wps_hash = v_baja;
        SELECT 1 AS ok, 'Combinación reactivada.' AS mensaje, 0 AS ya_existe, v_baja AS id_combinacion_wps_hash;
    ELSE
        INSERT INTO DodoM_combinaciones_wps_hash (id_wps, id_especificacion, id_tipo_union, id_materiales, proceso_soldadura, comentario, f_crear, e_crear)
        VALUES (p_id_wps, p_id_especificacion, p_id_tipo_union, p_id_materiales, v_proc, p_comentario, NOW(), p_e_crear);
        SELECT 1 AS ok, 'Combinación creada.' AS mensaje, 0 AS ya_existe, LAST_INSERT_ID() AS id_combinacion_wps_hash;
    END IF;
END $$

DROP PROCEDURE IF EXISTS sp_homolog_wps_hash_baja $$
CREATE PROCEDURE sp_homolog_wps_hash_baja(IN p_id_wps INT, IN p_id_especificacion INT, IN p_id_tipo_union INT, IN p_id_materiales INT,
                                          IN p_proceso VARCHAR(50), IN p_e_eliminar VARCHAR(50))
BEGIN
    UPDATE DodoM_combinaciones_wps_hash SET f_eliminar = NOW(), e_eliminar = p_e_eliminar
     WHERE id_wps = p_id_wps AND id_especificacion <=> p_id_especificacion AND id_tipo_union <=> p_id_tipo_union
       AND id_materiales <=> p_id_materiales AND fn_homolog_norm_proceso(proceso_soldadura) = fn_homolog_norm_proceso(p_proceso)
       AND f_eliminar IS NULL;
    SELECT IF(ROW_COUNT() > 0, 1, 0) AS ok, IF(ROW_COUNT() > 0, 'Combinación dada de baja.', 'No había combinación activa con esa clave.') AS mensaje;
END $$

-- Datos de la unión para crear una combinación desde ella.
DROP PROCEDURE IF EXISTS sp_homolog_wps_hash_preview_union $$
CREATE PROCEDURE sp_homolog_wps_hash_preview_union(IN p_id_union INT, IN p_proceso VARCHAR(50))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM gstpr_wm_uniones WHERE id_union = p_id_union AND f_eliminar IS NULL) THEN
        SELECT 0 AS ok, 'La unión no existe.' AS mensaje;
    ELSE
        SELECT IF(g.id_union IS NULL, 0, 1) AS ok,
               IF(g.id_union IS NULL, 'La unión no tiene características generales.',
                  IFNULL(ex.en_wps, CONCAT('Combinación ', IFNULL(e.cod_especificacion, '(todas)'), ' / ', IFNULL(t.tipo_union, '(todos)'), ' / ',
                         IFNULL(m.material, '(todos)'), ' / ', fn_homolog_norm_proceso(p_proceso)))) AS mensaje,
               -- La pestaña Preparar WPS avisa cuando la combinación de la unión ya está activa en algún WPS.
               IF(ex.en_wps IS NULL, 0, 1) AS ya_existe,
               u.id_union, u.cod_union, i.cod_isometrico,
               g.cod_especificacion AS id_especificacion, e.cod_especificacion,
               g.tipo_union AS id_tipo_union, t.tipo_union, g.material AS id_materiales, m.material,
               s.grosor_mm, fn_homolog_norm_proceso(p_proceso) AS proceso_soldadura
          FROM gstpr_wm_uniones u
          JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
          LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
          LEFT JOIN gstpr_wm_uniones_especificacion e ON e.id_especificacion = g.cod_especificacion
          LEFT JOIN gstpr_iso_tipo_union t ON t.id_tipo_union = g.tipo_union
          LEFT JOIN gstpr_iso_material m ON m.id_material = g.material
          LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = g.`schedule`
          LEFT JOIN (SELECT h.id_especificacion, h.id_tipo_union, h.id_materiales,
                            CONCAT('Ya existe en el WPS ', GROUP_CONCAT(DISTINCT w.procedimiento ORDER BY w.procedimiento SEPARATOR ', '), '.') AS en_wps
                       FROM DodoM_combinaciones_wps_hash h
                       JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
                      WHERE h.f_eliminar IS NULL AND h.proceso_soldadura = fn_homolog_norm_proceso(p_proceso)
                      GROUP BY h.id_especificacion, h.id_tipo_union, h.id_materiales) ex
                 ON ex.id_especificacion <=> g.cod_especificacion AND ex.id_tipo_union <=> g.tipo_union AND ex.id_materiales <=> g.material
         WHERE u.id_union = p_id_union AND u.f_eliminar IS NULL
         LIMIT 1;
    END IF;
END $$

-- Uniones del isométrico con sus datos de combinación y los WPS que las cubren.
DROP PROCEDURE IF EXISTS sp_homolog_uniones_isometrico $$
CREATE PROCEDURE sp_homolog_uniones_isometrico(IN p_id_isometrico INT)
BEGIN
    SELECT u.id_union, u.cod_union, i.cod_isometrico, g.cod_especificacion AS id_especificacion, e.cod_especificacion,
           g.tipo_union AS id_tipo_union, t.tipo_union, g.material AS id_materiales, m.material,
           (SELECT GROUP_CONCAT(DISTINCT CONCAT(w.procedimiento, ' (', fn_homolog_norm_proceso(h.proceso_soldadura), ')') ORDER BY w.procedimiento SEPARATOR ', ')
              FROM DodoM_combinaciones_wps_hash h JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
             WHERE h.f_eliminar IS NULL AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
               AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
               AND (h.id_materiales IS NULL OR h.id_materiales = g.material)) AS wps_compatibles
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
      LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
      LEFT JOIN gstpr_wm_uniones_especificacion e ON e.id_especificacion = g.cod_especificacion
      LEFT JOIN gstpr_iso_tipo_union t ON t.id_tipo_union = g.tipo_union
      LEFT JOIN gstpr_iso_material m ON m.id_material = g.material
     WHERE u.id_isometrico = p_id_isometrico AND u.f_eliminar IS NULL
     ORDER BY u.cod_union;
END $$

-- Procesos (y WPS) que las combinaciones permiten para la unión.
DROP PROCEDURE IF EXISTS sp_homolog_procesos_por_union $$
CREATE PROCEDURE sp_homolog_procesos_por_union(IN p_id_union INT)
BEGIN
    SELECT fn_homolog_norm_proceso(h.proceso_soldadura) AS proceso, h.id_wps, w.procedimiento, w.wps_portugal,
           CONCAT('Combinación ', IFNULL(e.cod_especificacion, '*'), ' / ', IFNULL(t.tipo_union, '*'), ' / ', IFNULL(m.material, '*')) AS detalle
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
      JOIN DodoM_combinaciones_wps_hash h ON h.f_eliminar IS NULL
           AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
           AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
           AND (h.id_materiales IS NULL OR h.id_materiales = g.material)
      JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
      LEFT JOIN gstpr_wm_uniones_especificacion e ON e.id_especificacion = h.id_especificacion
      LEFT JOIN gstpr_iso_tipo_union t ON t.id_tipo_union = h.id_tipo_union
      LEFT JOIN gstpr_iso_material m ON m.id_material = h.id_materiales
     WHERE u.id_union = p_id_union AND u.f_eliminar IS NULL
     ORDER BY proceso, w.procedimiento;
END $$

-- Núcleo de la validación: WPS requeridos por la unión × WPS homologados del soldador.
DROP PROCEDURE IF EXISTS sp_validar_wps_soldador_union $$
CREATE PROCEDURE sp_validar_wps_soldador_union(IN p_id_union INT, IN p_cod_soldador INT, IN p_fecha VARCHAR(30), IN p_proceso VARCHAR(50), IN p_id_wps_preferido INT)
BEGIN
    DECLARE v_f DATE DEFAULT IFNULL(DATE(NULLIF(TRIM(IFNULL(p_fecha, '')), '')), CURDATE());
    DECLARE v_proc VARCHAR(50) DEFAULT fn_homolog_norm_proceso(p_proceso);
    DECLARE v_req TEXT;
    DECLARE v_req_txt TEXT;
    DECLARE v_hom TEXT;
    DECLARE v_hom_txt TEXT;
    DECLARE v_comp TEXT;
    DECLARE v_comp_txt TEXT;
    DECLARE v_id_wps INT;
    DECLARE v_id_hom INT;
    DECLARE v_id_req INT;
    DECLARE v_proc_hom VARCHAR(255);
    DECLARE v_tipo VARCHAR(30);
    DECLARE v_hay_union INT DEFAULT 0;

    SELECT COUNT(*) INTO v_hay_union FROM gstpr_wm_uniones WHERE id_union = p_id_union AND f_eliminar IS NULL;

    DROP TEMPORARY TABLE IF EXISTS tmp_val_req;
    CREATE TEMPORARY TABLE tmp_val_req (id_wps INT PRIMARY KEY, procedimiento VARCHAR(255), proceso VARCHAR(50), exacto TINYINT);
    INSERT IGNORE INTO tmp_val_req
    SELECT h.id_wps, w.procedimiento, fn_homolog_norm_proceso(h.proceso_soldadura),
           IF(fn_homolog_norm_proceso(h.proceso_soldadura) = v_proc, 1, 0)
      FROM gstpr_wm_datos_caracteristicas_union_generales g
      JOIN DodoM_combinaciones_wps_hash h ON h.f_eliminar IS NULL
           AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
           AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
           AND (h.id_materiales IS NULL OR h.id_materiales = g.material)
      JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
     WHERE g.id_union = p_id_union AND g.f_eliminar IS NULL
     ORDER BY IF(fn_homolog_norm_proceso(h.proceso_soldadura) = v_proc, 0, 1);

    DROP TEMPORARY TABLE IF EXISTS tmp_val_hom;
    CREATE TEMPORARY TABLE tmp_val_hom (id_wps INT PRIMARY KEY, id_homologacion INT, procedimiento VARCHAR(255));
    INSERT IGNORE INTO tmp_val_hom
    SELECT h.id_wps, h.id_homologacion, w.procedimiento
      FROM DodoM_HomologacionSoldadores h
      JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
     WHERE h.cod_empleado = p_cod_soldador AND h.f_eliminar IS NULL
       AND h.f_homologacion <= v_f AND DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) >= v_f
     ORDER BY h.f_homologacion DESC;

    SELECT GROUP_CONCAT(id_wps ORDER BY id_wps), GROUP_CONCAT(CONCAT(procedimiento, ' [', id_wps, '] ', proceso) ORDER BY id_wps SEPARATOR ', ')
      INTO v_req, v_req_txt FROM tmp_val_req;
    SELECT GROUP_CONCAT(id_wps ORDER BY id_wps), GROUP_CONCAT(CONCAT(procedimiento, ' [', id_wps, ']') ORDER BY id_wps SEPARATOR ', ')
      INTO v_hom, v_hom_txt FROM tmp_val_hom;
    SELECT GROUP_CONCAT(r.id_wps ORDER BY r.exacto DESC, r.id_wps), GROUP_CONCAT(CONCAT(r.procedimiento, ' [', r.id_wps, ']') ORDER BY r.exacto DESC, r.id_wps SEPARATOR ', ')
      INTO v_comp, v_comp_txt
      FROM tmp_val_req r JOIN tmp_val_hom hm ON hm.id_wps = r.id_wps
     WHERE r.exacto = 1 OR r.proceso = 'GTAW+SMAW' OR v_proc = 'GTAW+SMAW';

    SELECT r.id_wps, hm.id_homologacion INTO v_id_wps, v_id_hom
      FROM tmp_val_req r JOIN tmp_val_hom hm ON hm.id_wps = r.id_wps
     WHERE r.exacto = 1 OR r.proceso = 'GTAW+SMAW' OR v_proc = 'GTAW+SMAW'
     ORDER BY (r.id_wps <=> p_id_wps_preferido) DESC, r.exacto DESC, r.id_wps LIMIT 1;
    SELECT id_wps INTO v_id_req FROM tmp_val_req ORDER BY exacto DESC, id_wps LIMIT 1;
    SELECT procedimiento INTO v_proc_hom FROM tmp_val_hom ORDER BY id_wps LIMIT 1;
    SET v_tipo = CASE WHEN v_id_wps IS NULL THEN 'NINGUNO'
                      WHEN EXISTS (SELECT 1 FROM tmp_val_req WHERE id_wps = v_id_wps AND exacto = 1) THEN 'EXACTO'
                      ELSE 'COMBINADO' END;

    SELECT IF(v_id_wps IS NULL, 0, 1) AS ok,
           CASE WHEN v_hay_union = 0 THEN 'La unión no existe.'
                WHEN v_req IS NULL THEN 'La unión no tiene WPS requerido (sin combinación para sus características).'
                WHEN v_hom IS NULL THEN CONCAT('El soldador ', p_cod_soldador, ' no tiene homologación vigente a ', v_f, '.')
                WHEN v_id_wps IS NULL THEN CONCAT('El soldador no está homologado en ningún WPS requerido para ', v_proc, '.')
                ELSE CONCAT('Homologado: WPS ', v_id_wps, ' (', v_tipo, ').') END AS mensaje,
           v_id_wps AS id_wps, v_id_hom AS id_homologacion, v_id_req AS id_wps_requerido,
           (SELECT id_wps FROM tmp_val_hom ORDER BY id_wps LIMIT 1) AS id_wps_homologado,
           v_comp AS wps_compatibles, v_comp_txt AS wps_compatibles_texto,
           v_req_txt AS wps_requeridos_union_texto, v_hom_txt AS wps_homologados_soldador_texto,
           v_proc_hom AS procedimiento_homologado,
           (SELECT procedimiento FROM tmp_val_req ORDER BY (id_wps <=> v_id_wps) DESC, exacto DESC, id_wps LIMIT 1) AS procedimiento_requerido,
           v_tipo AS tipo_compatibilidad_proceso, v_proc AS proceso, p_id_union AS id_union, p_cod_soldador AS cod_soldador, v_f AS fecha;
    DROP TEMPORARY TABLE IF EXISTS tmp_val_req;
    DROP TEMPORARY TABLE IF EXISTS tmp_val_hom;
END $$

-- Soldadores con homologación vigente en un WPS compatible con la unión.
DROP PROCEDURE IF EXISTS sp_homolog_soldadores_para_union $$
CREATE PROCEDURE sp_homolog_soldadores_para_union(IN p_id_union INT, IN p_fecha DATE, IN p_proceso VARCHAR(50))
BEGIN
    DECLARE v_f DATE DEFAULT IFNULL(p_fecha, CURDATE());
    DECLARE v_proc VARCHAR(50) DEFAULT fn_homolog_norm_proceso(p_proceso);
    SELECT hs.cod_empleado, TRIM(CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellidos, ''))) AS nombre_empleado,
           e.cod_soldador, e.cod_soldador_Portugal AS cod_sold_portugal, hs.id_homologacion, hs.id_wps,
           w.procedimiento, w.wps_portugal, fn_homolog_norm_proceso(h.proceso_soldadura) AS proceso,
           hs.f_homologacion, DATE_ADD(hs.f_homologacion, INTERVAL 3 YEAR) AS f_caducidad
      FROM gstpr_wm_datos_caracteristicas_union_generales g
      JOIN DodoM_combinaciones_wps_hash h ON h.f_eliminar IS NULL
           AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
           AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
           AND (h.id_materiales IS NULL OR h.id_materiales = g.material)
           AND (fn_homolog_norm_proceso(h.proceso_soldadura) = v_proc OR fn_homolog_norm_proceso(h.proceso_soldadura) = 'GTAW+SMAW' OR v_proc = 'GTAW+SMAW')
      JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
      JOIN DodoM_HomologacionSoldadores hs ON hs.id_wps = h.id_wps AND hs.f_eliminar IS NULL
           AND hs.f_homologacion <= v_f AND DATE_ADD(hs.f_homologacion, INTERVAL 3 YEAR) >= v_f
      LEFT JOIN empleados e ON e.cod_empleado = hs.cod_empleado
     WHERE g.id_union = p_id_union AND g.f_eliminar IS NULL
     GROUP BY hs.id_homologacion, proceso
     ORDER BY nombre_empleado, w.procedimiento;
END $$

-- Procesos sugeridos para la unión: por cada proceso de sus combinaciones, si el
-- soldador (o, sin soldador, alguno) está homologado a la fecha.
DROP PROCEDURE IF EXISTS sp_sugerir_procesos_soldadura_union $$
CREATE PROCEDURE sp_sugerir_procesos_soldadura_union(IN p_id_union INT, IN p_cod_soldador INT, IN p_fecha DATE)
BEGIN
    DECLARE v_f DATE DEFAULT IFNULL(p_fecha, CURDATE());
    SELECT x.proceso, MIN(x.id_wps) AS id_wps, MIN(x.procedimiento) AS procedimiento,
           IF(SUM(x.homologado) > 0, 1, 0) AS ok,
           IF(p_cod_soldador IS NULL, 'POR_SOLDADORES', 'POR_SOLDADOR') AS modo_validacion,
           CASE WHEN SUM(x.homologado) > 0 AND p_cod_soldador IS NULL THEN CONCAT(SUM(x.homologado), ' homologación(es) vigente(s)')
                WHEN SUM(x.homologado) > 0 THEN 'Soldador homologado'
                ELSE 'Sin homologación vigente' END AS mensaje
      FROM (SELECT fn_homolog_norm_proceso(h.proceso_soldadura) AS proceso, h.id_wps, w.procedimiento,
                   (SELECT COUNT(*) FROM DodoM_HomologacionSoldadores hs
                     WHERE hs.id_wps = h.id_wps AND hs.f_eliminar IS NULL
                       AND (p_cod_soldador IS NULL OR hs.cod_empleado = p_cod_soldador)
                       AND hs.f_homologacion <= v_f AND DATE_ADD(hs.f_homologacion, INTERVAL 3 YEAR) >= v_f) AS homologado
              FROM gstpr_wm_datos_caracteristicas_union_generales g
              JOIN DodoM_combinaciones_wps_hash h ON h.f_eliminar IS NULL
                   AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
                   AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
                   AND (h.id_materiales IS NULL OR h.id_materiales = g.material)
              JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
             WHERE g.id_union = p_id_union AND g.f_eliminar IS NULL) x
     GROUP BY x.proceso
     ORDER BY ok DESC, x.proceso;
END $$

-- ---------------------------------------------------------------- coladas de aporte
DROP PROCEDURE IF EXISTS sp_colada_vigencia_listar $$
CREATE PROCEDURE sp_colada_vigencia_listar(IN p_id_asunto INT, IN p_id_material_base INT, IN p_solo_vigentes TINYINT)
BEGIN
    SELECT v.id_colada_vigencia, v.id_asunto, v.id_material_base, mb.material_base, mb.f_number, v.colada, v.f_inicio, v.f_fin,
           IF(CURDATE() BETWEEN v.f_inicio AND COALESCE(v.f_fin, DATE('9999-12-31')), 1, 0) AS es_vigente, v.f_crear, v.e_crear
      FROM DodoM_material_aporte_colada_vigencia v
      LEFT JOIN gstpr_calidad_material_base mb ON mb.id_material_base = v.id_material_base
     WHERE v.id_asunto = p_id_asunto AND v.f_eliminar IS NULL
       AND (p_id_material_base IS NULL OR v.id_material_base = p_id_material_base)
       AND (IFNULL(p_solo_vigentes, 0) = 0 OR CURDATE() BETWEEN v.f_inicio AND COALESCE(v.f_fin, DATE('9999-12-31')))
     ORDER BY mb.material_base, v.f_inicio DESC;
END $$

-- Nueva colada vigente desde p_f_inicio: cierra la anterior abierta el día antes.
DROP PROCEDURE IF EXISTS sp_colada_vigencia_guardar $$
CREATE PROCEDURE sp_colada_vigencia_guardar(IN p_id_asunto INT, IN p_id_material_base INT, IN p_colada VARCHAR(255), IN p_f_inicio DATE, IN p_e_crear VARCHAR(50))
proc: BEGIN
    IF TRIM(IFNULL(p_colada, '')) = '' OR p_id_material_base IS NULL OR p_f_inicio IS NULL THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Material, colada y fecha de inicio son obligatorios.';
    END IF;
    IF EXISTS (SELECT 1 FROM DodoM_material_aporte_colada_vigencia WHERE id_asunto = p_id_asunto AND id_material_base = p_id_material_base
                AND f_eliminar IS NULL AND f_inicio = p_f_inicio) THEN
        UPDATE DodoM_material_aporte_colada_vigencia SET colada = TRIM(p_colada), e_crear = p_e_crear, f_crear = NOW()
         WHERE id_asunto = p_id_asunto AND id_material_base = p_id_material_base AND f_eliminar IS NULL AND f_inicio = p_f_inicio;
        SELECT 1 AS ok, 'Colada actualizada.' AS mensaje;
        LEAVE proc;
    END IF;
    UPDATE DodoM_material_aporte_colada_vigencia SET f_fin = p_f_inicio - INTERVAL 1 DAY
     WHERE id_asunto = p_id_asunto AND id_material_base = p_id_material_base AND f_eliminar IS NULL
       AND f_inicio < p_f_inicio AND (f_fin IS NULL OR f_fin >= p_f_inicio);
    INSERT INTO DodoM_material_aporte_colada_vigencia (id_asunto, id_material_base, colada, f_inicio, f_fin, f_crear, e_crear)
    VALUES (p_id_asunto, p_id_material_base, TRIM(p_colada), p_f_inicio,
            (SELECT MIN(x.f_inicio) - INTERVAL 1 DAY FROM DodoM_material_aporte_colada_vigencia x
              WHERE x.id_asunto = p_id_asunto AND x.id_material_base = p_id_material_base AND x.f_eliminar IS NULL AND x.f_inicio > p_f_inicio),
            NOW(), p_e_crear);
    SELECT 1 AS ok, 'Colada guardada.' AS mensaje;
END $$

-- Copia a la tabla de vigencias las coladas del histórico por asunto que aún no estén.
DROP PROCEDURE IF EXISTS sp_colada_vigencia_migrar_legacy $$
CREATE PROCEDURE sp_colada_vigencia_migrar_legacy(IN p_id_asunto INT, IN p_f_inicio_default DATE, IN p_e_crear VARCHAR(50))
BEGIN
    INSERT INTO DodoM_material_aporte_colada_vigencia (id_asunto, id_material_base, colada, f_inicio, f_fin, f_crear, e_crear)
    SELECT DISTINCT leg.id_asunto, leg.id_material_base, TRIM(leg.colada), IFNULL(p_f_inicio_default, '2020-01-01'), NULL, NOW(), p_e_crear
      FROM gstpr_calidad_material_base_coladas_tipo_asunto leg
     WHERE leg.id_asunto = p_id_asunto AND leg.colada IS NOT NULL AND TRIM(leg.colada) <> ''
       AND NOT EXISTS (SELECT 1 FROM DodoM_material_aporte_colada_vigencia v
                        WHERE v.id_asunto = leg.id_asunto AND v.id_material_base = leg.id_material_base AND v.f_eliminar IS NULL);
    SELECT ROW_COUNT() AS filas_insertadas;
END $$

-- =============================================================================
-- NO HOMOLOGADAS Y CONTROL DE ENVÍO DE UNIONES AL CLIENTE
-- Log: DodoM_wps_no_homologado_log (última fila por unión).
-- Control: DodoM_cliente_uniones_control (una fila por asunto/unión).
-- =============================================================================

-- WPS homologado del soldador que cubre la unión con el proceso a la fecha (NULL si ninguno).
DROP FUNCTION IF EXISTS fn_homolog_wps_union $$
CREATE FUNCTION fn_homolog_wps_union(p_id_union INT, p_cod_soldador INT, p_fecha DATE, p_proceso VARCHAR(50)) RETURNS INT
READS SQL DATA
BEGIN
    DECLARE v INT;
    DECLARE v_proc VARCHAR(50) DEFAULT fn_homolog_norm_proceso(p_proceso);
    SELECT h.id_wps INTO v
      FROM gstpr_wm_datos_caracteristicas_union_generales g
      JOIN DodoM_combinaciones_wps_hash h ON h.f_eliminar IS NULL
           AND (h.id_especificacion IS NULL OR h.id_especificacion = g.cod_especificacion)
           AND (h.id_tipo_union IS NULL OR h.id_tipo_union = g.tipo_union)
           AND (h.id_materiales IS NULL OR h.id_materiales = g.material)
           AND (fn_homolog_norm_proceso(h.proceso_soldadura) = v_proc OR fn_homolog_norm_proceso(h.proceso_soldadura) = 'GTAW+SMAW' OR v_proc = 'GTAW+SMAW')
      JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps AND w.f_eliminar IS NULL
      JOIN DodoM_HomologacionSoldadores hs ON hs.id_wps = h.id_wps AND hs.cod_empleado = p_cod_soldador AND hs.f_eliminar IS NULL
           AND hs.f_homologacion <= IFNULL(p_fecha, CURDATE()) AND DATE_ADD(hs.f_homologacion, INTERVAL 3 YEAR) >= IFNULL(p_fecha, CURDATE())
     WHERE g.id_union = p_id_union AND g.f_eliminar IS NULL
     ORDER BY (fn_homolog_norm_proceso(h.proceso_soldadura) = v_proc) DESC, h.id_wps
     LIMIT 1;
    RETURN v;
END $$

-- Rellena tmp_nh (una fila por unión del log del asunto) con su estado actual:
-- CASABLE (WPS compatible y es el guardado), CASADA_SIN_WPS, CASADA_OTRO_WPS,
-- CASADA_OTRO_PROCESO (solo compatible con otro proceso), PENDIENTE, RESUELTA (ya en control).
DROP PROCEDURE IF EXISTS sp_no_homologadas_calcular $$
CREATE PROCEDURE sp_no_homologadas_calcular(IN p_id_asunto INT)
BEGIN
    DROP TEMPORARY TABLE IF EXISTS tmp_nh;
    CREATE TEMPORARY TABLE tmp_nh (id_union INT PRIMARY KEY, cod_isometrico VARCHAR(255), cod_union VARCHAR(255), cod_empleado INT,
                                   fecha_soldado DATE, proceso_soldadura VARCHAR(50), wps_guardado INT, id_wps_requerido_log INT,
                                   mensaje_log VARCHAR(1000), f_log DATETIME, id_wps_compatible INT, id_wps_otro_proceso INT,
                                   estado_control VARCHAR(50), estado VARCHAR(30), es_casable TINYINT);
    INSERT INTO tmp_nh (id_union, cod_isometrico, cod_union, cod_empleado, fecha_soldado, proceso_soldadura, wps_guardado,
                        id_wps_requerido_log, mensaje_log, f_log, estado_control)
    SELECT u.id_union, i.cod_isometrico, u.cod_union, IFNULL(p.soldador1, nh.cod_empleado), DATE(IFNULL(p.fecha_soldado, nh.f_soldado)),
           fn_homolog_norm_proceso(IFNULL(p.proceso_soldadura, nh.proceso_soldadura)), p.wps, nh.id_wps_requerido,
           nh.mensaje_validacion, nh.f_crear, ctrl.estado_control
      FROM DodoM_wps_no_homologado_log nh
      JOIN (SELECT id_union, MAX(f_crear) AS f_ult FROM DodoM_wps_no_homologado_log GROUP BY id_union) ult
           ON ult.id_union = nh.id_union AND ult.f_ult = nh.f_crear
      JOIN gstpr_wm_uniones u ON u.id_union = nh.id_union AND u.f_eliminar IS NULL
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
      LEFT JOIN DodoM_cliente_uniones_control ctrl ON ctrl.id_union = u.id_union AND ctrl.id_asunto = p_id_asunto
     GROUP BY u.id_union;
    UPDATE tmp_nh SET id_wps_compatible = fn_homolog_wps_union(id_union, cod_empleado, fecha_soldado, proceso_soldadura);
    UPDATE tmp_nh SET id_wps_otro_proceso = IFNULL(fn_homolog_wps_union(id_union, cod_empleado, fecha_soldado, IF(proceso_soldadura = 'GTAW', 'SMAW', 'GTAW')),
                                                   fn_homolog_wps_union(id_union, cod_empleado, fecha_soldado, 'GTAW+SMAW'))
     WHERE id_wps_compatible IS NULL;
    UPDATE tmp_nh SET estado = CASE
            WHEN estado_control IN ('PENDIENTE_REENVIO', 'REENVIADA', 'RESUELTA') THEN 'RESUELTA'
            WHEN id_wps_compatible IS NOT NULL AND wps_guardado IS NULL THEN 'CASADA_SIN_WPS'
            WHEN id_wps_compatible IS NOT NULL AND wps_guardado <> id_wps_compatible
                 AND fn_homolog_wps_union(id_union, cod_empleado, fecha_soldado, proceso_soldadura) IS NOT NULL
                 AND NOT EXISTS (SELECT 1 FROM DodoM_HomologacionSoldadores hs WHERE hs.id_wps = wps_guardado AND hs.cod_empleado = tmp_nh.cod_empleado AND hs.f_eliminar IS NULL AND hs.f_homologacion <= IFNULL(tmp_nh.fecha_soldado, CURDATE()) AND DATE_ADD(hs.f_homologacion, INTERVAL 3 YEAR) >= IFNULL(tmp_nh.fecha_soldado, CURDATE()))
                 THEN 'CASADA_OTRO_WPS'
            WHEN id_wps_compatible IS NOT NULL THEN 'CASABLE'
            WHEN id_wps_otro_proceso IS NOT NULL THEN 'CASADA_OTRO_PROCESO'
            ELSE 'PENDIENTE' END;
    UPDATE tmp_nh SET es_casable = IF(estado IN ('CASABLE', 'CASADA_SIN_WPS', 'CASADA_OTRO_WPS'), 1, 0);
END $$

DROP PROCEDURE IF EXISTS sp_no_homologadas_resumen $$
CREATE PROCEDURE sp_no_homologadas_resumen(IN p_id_asunto INT)
BEGIN
    CALL sp_no_homologadas_calcular(p_id_asunto);
    SELECT COUNT(*) AS total_log,
           IFNULL(SUM(es_casable), 0) AS total_casables,
           IFNULL(SUM(estado = 'PENDIENTE'), 0) AS total_pendientes,
           IFNULL(SUM(estado = 'CASADA_SIN_WPS'), 0) AS total_casada_sin_wps,
           IFNULL(SUM(estado = 'CASADA_OTRO_WPS'), 0) AS total_casada_otro_wps,
           IFNULL(SUM(estado = 'CASADA_OTRO_PROCESO'), 0) AS total_casada_otro_proceso,
           IFNULL(SUM(estado = 'RESUELTA'), 0) AS total_resueltas
      FROM tmp_nh;
    DROP TEMPORARY TABLE IF EXISTS tmp_nh;
END $$

DROP PROCEDURE IF EXISTS sp_no_homologadas_revalidar $$
CREATE PROCEDURE sp_no_homologadas_revalidar(IN p_id_asunto INT, IN p_estado_filtro VARCHAR(50))
BEGIN
    DECLARE v_f VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(p_estado_filtro, '')));
    CALL sp_no_homologadas_calcular(p_id_asunto);
    SELECT n.id_union, n.cod_isometrico, n.cod_union, n.estado, n.es_casable, n.cod_empleado AS soldador,
           TRIM(CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellidos, ''))) AS nombre_soldador,
           n.fecha_soldado, n.proceso_soldadura, n.wps_guardado, wg.procedimiento AS wps_guardado_texto,
           n.id_wps_compatible, wc.procedimiento AS wps_compatible_texto, n.id_wps_otro_proceso,
           n.id_wps_requerido_log, n.mensaje_log, n.f_log, n.estado_control
      FROM tmp_nh n
      LEFT JOIN empleados e ON e.cod_empleado = n.cod_empleado
      LEFT JOIN gstpr_calidad_wps wg ON wg.id_wps = n.wps_guardado
      LEFT JOIN gstpr_calidad_wps wc ON wc.id_wps = n.id_wps_compatible
     WHERE v_f = '' OR n.estado = v_f OR (v_f = 'CASABLE' AND n.es_casable = 1)
     ORDER BY n.estado, n.cod_isometrico, n.cod_union;
    DROP TEMPORARY TABLE IF EXISTS tmp_nh;
END $$

-- Control de una unión: queda pendiente de reenvío por resolución de homologación.
DROP PROCEDURE IF EXISTS sp_cliente_uniones_marcar_resuelta_para_reenvio $$
CREATE PROCEDURE sp_cliente_uniones_marcar_resuelta_para_reenvio(IN p_id_union INT, IN p_motivo VARCHAR(500), IN p_e_mod VARCHAR(50))
BEGIN
    DECLARE v_asunto INT;
    SELECT i.id_asunto INTO v_asunto FROM gstpr_wm_uniones u JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
     WHERE u.id_union = p_id_union AND u.f_eliminar IS NULL;
    IF v_asunto IS NULL THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'La unión no existe.';
    END IF;
    IF EXISTS (SELECT 1 FROM DodoM_cliente_uniones_control WHERE id_asunto = v_asunto AND id_union = p_id_union) THEN
        UPDATE DodoM_cliente_uniones_control
           SET estado_control = 'PENDIENTE_REENVIO', motivo_pendiente = 'RESUELTA_PARA_REENVIO',
               observacion_pendiente = p_motivo, f_mod = NOW(), e_mod = p_e_mod
         WHERE id_asunto = v_asunto AND id_union = p_id_union;
    ELSE
        INSERT INTO DodoM_cliente_uniones_control (id_asunto, id_union, estado_control, motivo_pendiente, observacion_pendiente, f_crear, e_crear)
        VALUES (v_asunto, p_id_union, 'PENDIENTE_REENVIO', 'RESUELTA_PARA_REENVIO', p_motivo, NOW(), p_e_mod);
    END IF;
END $$

-- Marca en lote las casables del asunto (y rellena p.wps vacío si p_actualizar_wps = 1).
DROP PROCEDURE IF EXISTS sp_no_homologadas_marcar_resueltas_para_reenvio $$
CREATE PROCEDURE sp_no_homologadas_marcar_resueltas_para_reenvio(IN p_id_asunto INT, IN p_dry_run TINYINT, IN p_e_mod VARCHAR(50),
                                                                 IN p_actualizar_wps TINYINT, IN p_motivo VARCHAR(500))
BEGIN
    DECLARE v_cas INT DEFAULT 0;
    DECLARE v_ins INT DEFAULT 0;
    DECLARE v_upd INT DEFAULT 0;
    DECLARE v_wps INT DEFAULT 0;
    CALL sp_no_homologadas_calcular(p_id_asunto);
    SELECT COUNT(*) INTO v_cas FROM tmp_nh WHERE es_casable = 1;
    IF IFNULL(p_dry_run, 0) = 0 THEN
        IF IFNULL(p_actualizar_wps, 0) = 1 THEN
            UPDATE gstpr_wm_datos_produccion_union p JOIN tmp_nh n ON n.id_union = p.id_union AND n.es_casable = 1
               SET p.wps = n.id_wps_compatible
             WHERE p.f_eliminar IS NULL AND p.wps IS NULL;
            SET v_wps = ROW_COUNT();
        END IF;
        UPDATE DodoM_cliente_uniones_control c JOIN tmp_nh n ON n.id_union = c.id_union AND n.es_casable = 1
           SET c.estado_control = 'PENDIENTE_REENVIO', c.motivo_pendiente = 'RESUELTA_PARA_REENVIO',
               c.observacion_pendiente = p_motivo, c.f_mod = NOW(), c.e_mod = p_e_mod
         WHERE c.id_asunto = p_id_asunto;
        SET v_upd = ROW_COUNT();
        INSERT INTO DodoM_cliente_uniones_control (id_asunto, id_union, estado_control, motivo_pendiente, observacion_pendiente, f_crear, e_crear)
        SELECT p_id_asunto, n.id_union, 'PENDIENTE_REENVIO', 'RESUELTA_PARA_REENVIO', p_motivo, NOW(), p_e_mod
          FROM tmp_nh n
         WHERE n.es_casable = 1
           AND NOT EXISTS (SELECT 1 FROM DodoM_cliente_uniones_control c WHERE c.id_asunto = p_id_asunto AND c.id_union = n.id_union);
        SET v_ins = ROW_COUNT();
    END IF;
    SELECT v_cas AS uniones_casables, v_ins AS filas_control_insertadas, v_upd AS filas_control_actualizadas,
           v_wps AS filas_wps_produccion_actualizadas, IFNULL(p_dry_run, 0) AS dry_run;
    DROP TEMPORARY TABLE IF EXISTS tmp_nh;
END $$

-- Tras importar un WDUMP: las uniones del fichero que estaban en el log de no
-- homologadas y hoy tienen WPS compatible quedan resueltas (control RESUELTA).
DROP PROCEDURE IF EXISTS sp_no_homologadas_resolver_tras_import_wdump $$
CREATE PROCEDURE sp_no_homologadas_resolver_tras_import_wdump(IN p_id_asunto INT, IN p_id_fichero BIGINT, IN p_tabla_csv VARCHAR(128),
                                                              IN p_tabla_ids VARCHAR(128), IN p_e_mod VARCHAR(50), IN p_dry_run TINYINT)
BEGIN
    DECLARE v_res INT DEFAULT 0;
    DECLARE v_ins INT DEFAULT 0;
    DECLARE v_upd INT DEFAULT 0;
    CALL sp_no_homologadas_calcular(p_id_asunto);
    DROP TEMPORARY TABLE IF EXISTS tmp_nh_fichero;
    CREATE TEMPORARY TABLE tmp_nh_fichero (id_union INT PRIMARY KEY);
    IF (SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN (p_tabla_csv, p_tabla_ids)) = 2 THEN
        SET @nh_sql = CONCAT('INSERT IGNORE INTO tmp_nh_fichero (id_union) SELECT DISTINCT d.id_union FROM `', REPLACE(p_tabla_ids, '`', '``'),
                             '` d INNER JOIN `', REPLACE(p_tabla_csv, '`', '``'), '` c ON c.id_desglose_csv = d.id_desglose_csv ',
                             'WHERE c.id_fichero = ', CAST(p_id_fichero AS CHAR), ' AND d.id_union IS NOT NULL');
        PREPARE st_nh FROM @nh_sql;
        EXECUTE st_nh;
        DEALLOCATE PREPARE st_nh;
    END IF;
    SELECT COUNT(*) INTO v_res FROM tmp_nh n JOIN tmp_nh_fichero f ON f.id_union = n.id_union
     WHERE n.id_wps_compatible IS NOT NULL AND n.estado <> 'RESUELTA';
    IF IFNULL(p_dry_run, 0) = 0 THEN
        UPDATE DodoM_cliente_uniones_control c
          JOIN tmp_nh n ON n.id_union = c.id_union AND n.id_wps_compatible IS NOT NULL AND n.estado <> 'RESUELTA'
          JOIN tmp_nh_fichero f ON f.id_union = n.id_union
           SET c.estado_control = 'RESUELTA', c.motivo_pendiente = NULL,
               c.observacion_pendiente = CONCAT('Resuelta tras WDUMP fichero ', p_id_fichero), c.f_mod = NOW(), c.e_mod = p_e_mod
         WHERE c.id_asunto = p_id_asunto;
        SET v_upd = ROW_COUNT();
        INSERT INTO DodoM_cliente_uniones_control (id_asunto, id_union, estado_control, observacion_pendiente, f_crear, e_crear)
        SELECT p_id_asunto, n.id_union, 'RESUELTA', CONCAT('Resuelta tras WDUMP fichero ', p_id_fichero), NOW(), p_e_mod
          FROM tmp_nh n JOIN tmp_nh_fichero f ON f.id_union = n.id_union
         WHERE n.id_wps_compatible IS NOT NULL AND n.estado <> 'RESUELTA'
           AND NOT EXISTS (SELECT 1 FROM DodoM_cliente_uniones_control c WHERE c.id_asunto = p_id_asunto AND c.id_union = n.id_union);
        SET v_ins = ROW_COUNT();
    END IF;
    SELECT v_res AS uniones_resueltas_fichero, v_ins AS filas_control_insertadas, v_upd AS filas_control_actualizadas;
    DROP TEMPORARY TABLE IF EXISTS tmp_nh_fichero;
    DROP TEMPORARY TABLE IF EXISTS tmp_nh;
END $$

-- =============================================================================
-- FICHEROS DE PRODUCCIÓN DE UNIONES PARA EL CLIENTE (Import_Weld Progress)
-- Columnas de la plantilla del cliente, en su orden (empieza en la columna A).
-- Lotes: DodoM_cliente_uniones_envio_lote / DodoM_cliente_uniones_envio_det.
-- DWIR: prefijo VT-SELRIRA y número correlativo por asunto.
-- =============================================================================

-- Deja en tmp_wp_sel (id_union) → tmp_wp (filas de la plantilla) las uniones elegidas.
-- Si el asunto tiene WDUMP descargado, la unión que no viene en el último lleva en Error el aviso
-- «no existe en LorneRel» (el formulario la excluye salvo «Incluir uniones que no están en el WDUMP»).
DROP PROCEDURE IF EXISTS sp_cliente_uniones_construir_weld_progress $$
CREATE PROCEDURE sp_cliente_uniones_construir_weld_progress(IN p_id_asunto INT, IN p_dwir VARCHAR(50))
BEGIN
    DECLARE v_idf BIGINT DEFAULT fn_import_ultimo_fichero(p_id_asunto, 'WDUMP');
    DECLARE v_csv VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'WDUMP', 'csv');
    DECLARE v_ids VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'WDUMP', 'ids');
    DECLARE v_hay_wdump TINYINT DEFAULT 0;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_wdump;
    CREATE TEMPORARY TABLE tmp_wp_wdump (id_union INT PRIMARY KEY);
    IF v_idf IS NOT NULL AND (SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()
                               AND TABLE_NAME = v_ids AND COLUMN_NAME = 'id_union') = 1 THEN
        SET v_hay_wdump = 1;
        SET @wp_sql = CONCAT('INSERT IGNORE INTO tmp_wp_wdump SELECT DISTINCT d.id_union FROM `', v_csv, '` c JOIN `', v_ids,
                             '` d ON d.id_desglose_csv = c.id_desglose_csv WHERE c.id_fichero = ', v_idf, ' AND d.id_union IS NOT NULL');
        PREPARE st_wp FROM @wp_sql;
        EXECUTE st_wp;
        DEALLOCATE PREPARE st_wp;
    END IF;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp;
    CREATE TEMPORARY TABLE tmp_wp AS
    SELECT u.id_union,
           i.cod_isometrico AS `ISO Number`, IFNULL(t.cod_tramo, '') AS `Spool No.`, u.cod_union AS `Weld No.`, '' AS `Rev No.`, '' AS `Weld Cat`,
           IFNULL(tu.tipo_union, '') AS `Weld Type`, IFNULL(CAST(dia.diametro_pulgadas AS CHAR), IFNULL(CAST(gu.diametro AS CHAR), '')) AS `Dia inch`,
           IFNULL(REPLACE(CAST(s.grosor_mm AS CHAR), '.', ','), '') AS `Thickness`, IFNULL(mat.material, '') AS `Material Type`,
           IFNULL(DATE_FORMAT(p.fecha_armado, '%d-%b-%Y'), 'NA') AS `Cutting Date`, IFNULL(DATE_FORMAT(p.fecha_armado, '%d-%b-%Y'), 'NA') AS `Beveling Date`,
           IFNULL(DATE_FORMAT(p.fecha_punteado, '%d-%b-%Y'), 'NA') AS `Fitup Date`, 'NA' AS `Preheat Date`,
           IFNULL(DATE_FORMAT(p.fecha_soldado, '%d-%b-%Y'), 'NA') AS `Weld Date`, IFNULL(p_dwir, '') AS `DWIR No.`, 'SELRIRA' AS `Sub-Contractor`,
           '' AS `Rework Code`, '1' AS `Weldpoint No.`, IFNULL(w.procedimiento, '') AS `WPS No.`,
           IFNULL(CAST(emp.cod_soldador_Portugal AS CHAR), IFNULL(CAST(p.soldador1 AS CHAR), '')) AS `Welder`, '0-360' AS `Weld Direction`,
           '100' AS `Root`, '0' AS `Heat`, '0' AS `Fill`, '100' AS `Cap`,
           IFNULL((SELECT v.colada FROM DodoM_material_aporte_colada_vigencia v
                    WHERE v.id_asunto = p_id_asunto AND v.id_material_base = w.metal_aportacion_varilla AND v.f_eliminar IS NULL
                      AND DATE(p.fecha_soldado) BETWEEN v.f_inicio AND COALESCE(v.f_fin, DATE('9999-12-31'))
                    ORDER BY v.f_inicio DESC LIMIT 1), '') AS `FILLER MTL TRACE1`,
           IFNULL((SELECT v.colada FROM DodoM_material_aporte_colada_vigencia v
                    WHERE v.id_asunto = p_id_asunto AND v.id_material_base = w.metal_aportacion_electrodo AND v.f_eliminar IS NULL
                      AND DATE(p.fecha_soldado) BETWEEN v.f_inicio AND COALESCE(v.f_fin, DATE('9999-12-31'))
                    ORDER BY v.f_inicio DESC LIMIT 1), '') AS `FILLER MTL TRACE2`,
           CASE WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%GTAW%' AND UPPER(IFNULL(w.procedimiento, '')) LIKE '%SMAW%' THEN 'GTAW-SMAW'
                WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%GTAW%' THEN 'GTAW'
                WHEN UPPER(IFNULL(w.procedimiento, '')) LIKE '%SMAW%' THEN 'SMAW' ELSE '' END AS `WELDING PROCESS`,
           '' AS `FILLER MTL TRACE3`,
           CONCAT_WS(' | ', IF(p.soldador1 IS NULL, 'Sin soldador', NULL), IF(w.id_wps IS NULL, 'Sin WPS', NULL),
                     IF(v_hay_wdump = 1 AND NOT EXISTS (SELECT 1 FROM tmp_wp_wdump x WHERE x.id_union = u.id_union), 'no existe en LorneRel', NULL)) AS `Error`,
           IFNULL(w.metal_aportacion_varilla, 0) AS aporte_varilla, IFNULL(w.metal_aportacion_electrodo, 0) AS aporte_electrodo,
           p.fecha_soldado
      FROM tmp_wp_sel sel
      JOIN gstpr_wm_uniones u ON u.id_union = sel.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo
      LEFT JOIN (SELECT g.id_union, MAX(g.tipo_union) AS tipo_union, MAX(g.diametro) AS diametro, MAX(g.material) AS material, MAX(g.`schedule`) AS `schedule`
                   FROM gstpr_wm_datos_caracteristicas_union_generales g WHERE g.f_eliminar IS NULL GROUP BY g.id_union) gu ON gu.id_union = u.id_union
      LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union
      LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro
      LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material
      LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = gu.`schedule`
      LEFT JOIN (SELECT px.id_union, MAX(px.fecha_armado) AS fecha_armado, MAX(px.fecha_punteado) AS fecha_punteado, MAX(px.fecha_soldado) AS fecha_soldado,
                        MAX(px.soldador1) AS soldador1, MAX(px.wps) AS wps
                   FROM gstpr_wm_datos_produccion_union px WHERE px.f_eliminar IS NULL GROUP BY px.id_union) p ON p.id_union = u.id_union
      LEFT JOIN gstpr_calidad_wps w ON w.id_wps = p.wps AND w.f_eliminar IS NULL
      LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_wdump;
END $$

-- Devuelve el DWIR a usar: el del lote del mismo día (si se reutiliza) o el siguiente.
DROP PROCEDURE IF EXISTS sp_cliente_uniones_dwir $$
CREATE PROCEDURE sp_cliente_uniones_dwir(IN p_id_asunto INT, IN p_fecha DATE, IN p_reutilizar TINYINT,
                                         OUT o_prefijo VARCHAR(50), OUT o_propuesto VARCHAR(50), OUT o_ultimo VARCHAR(50))
BEGIN
    DECLARE v_n INT DEFAULT 0;
    DECLARE v_dia VARCHAR(50);
    SET o_prefijo = 'VT-SELRIRA';
    SELECT l.dwir_no INTO o_ultimo FROM DodoM_cliente_uniones_envio_lote l
     WHERE l.id_asunto = p_id_asunto AND IFNULL(l.dwir_no, '') <> '' ORDER BY l.id_envio_lote DESC LIMIT 1;
    SELECT IFNULL(MAX(CAST(REGEXP_REPLACE(l.dwir_no, '^.*[^0-9]', '') AS UNSIGNED)), 0) INTO v_n
      FROM DodoM_cliente_uniones_envio_lote l WHERE l.id_asunto = p_id_asunto AND l.dwir_no REGEXP '[0-9]+$';
    IF IFNULL(p_reutilizar, 0) = 1 THEN
        SELECT l.dwir_no INTO v_dia FROM DodoM_cliente_uniones_envio_lote l
         WHERE l.id_asunto = p_id_asunto AND l.fecha_produccion = p_fecha AND IFNULL(l.dwir_no, '') <> ''
         ORDER BY l.id_envio_lote DESC LIMIT 1;
    END IF;
    SET o_propuesto = IFNULL(v_dia, CONCAT(o_prefijo, '-', LPAD(v_n + 1, 4, '0')));
END $$

-- Registra el lote y su detalle (p_confirmar = 1) y devuelve el id del lote.
DROP PROCEDURE IF EXISTS sp_cliente_uniones_registrar_lote $$
CREATE PROCEDURE sp_cliente_uniones_registrar_lote(IN p_id_asunto INT, IN p_tipo VARCHAR(30), IN p_fecha DATE, IN p_nombre VARCHAR(255),
                                                   IN p_ruta VARCHAR(500), IN p_dwir VARCHAR(50), IN p_e_crear VARCHAR(50), IN p_accion VARCHAR(30),
                                                   OUT o_id_lote BIGINT)
BEGIN
    INSERT INTO DodoM_cliente_uniones_envio_lote (id_asunto, tipo_envio, fecha_produccion, nombre_fichero, ruta_fichero, estado_lote,
                                                  total_uniones_fichero, dwir_no, f_crear, e_crear)
    VALUES (p_id_asunto, p_tipo, p_fecha, p_nombre, p_ruta, 'GENERADO', (SELECT COUNT(*) FROM tmp_wp), p_dwir, NOW(), p_e_crear);
    SET o_id_lote = LAST_INSERT_ID();
    INSERT INTO DodoM_cliente_uniones_envio_det (id_envio_lote, id_union, accion_envio, f_crear, e_crear)
    SELECT o_id_lote, id_union, p_accion, NOW(), p_e_crear FROM tmp_wp;
    UPDATE DodoM_cliente_uniones_control c JOIN tmp_wp w ON w.id_union = c.id_union
       SET c.estado_control = IF(p_accion = 'REENVIO', 'REENVIADA', 'ENVIADA'), c.motivo_pendiente = NULL, c.f_mod = NOW(), c.e_mod = p_e_crear
     WHERE c.id_asunto = p_id_asunto;
    INSERT INTO DodoM_cliente_uniones_control (id_asunto, id_union, estado_control, f_crear, e_crear)
    SELECT p_id_asunto, w.id_union, IF(p_accion = 'REENVIO', 'REENVIADA', 'ENVIADA'), NOW(), p_e_crear FROM tmp_wp w
     WHERE NOT EXISTS (SELECT 1 FROM DodoM_cliente_uniones_control c WHERE c.id_asunto = p_id_asunto AND c.id_union = w.id_union);
END $$

-- Producción de un día (o atrasada: soldada antes y nunca enviada, capturada el día indicado).
DROP PROCEDURE IF EXISTS sp_cliente_uniones_generar_dataset_produccion_fecha $$
CREATE PROCEDURE sp_cliente_uniones_generar_dataset_produccion_fecha(IN p_id_asunto INT, IN p_fecha_produccion DATE, IN p_nombre_fichero VARCHAR(255),
                                                                     IN p_ruta_fichero VARCHAR(500), IN p_e_crear VARCHAR(50), IN p_confirmar_dwir TINYINT,
                                                                     IN p_reutilizar_dwir_dia TINYINT, IN p_modo_atrasada TINYINT, IN p_fecha_captura DATE)
BEGIN
    DECLARE v_pref VARCHAR(50);
    DECLARE v_prop VARCHAR(50);
    DECLARE v_ult VARCHAR(50);
    DECLARE v_lote BIGINT DEFAULT NULL;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
    CREATE TEMPORARY TABLE tmp_wp_sel (id_union INT PRIMARY KEY);
    INSERT IGNORE INTO tmp_wp_sel
    SELECT p.id_union FROM gstpr_wm_datos_produccion_union p
      JOIN gstpr_wm_uniones u ON u.id_union = p.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
     WHERE p.f_eliminar IS NULL AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
       AND ((IFNULL(p_modo_atrasada, 0) = 0 AND DATE(p.fecha_soldado) = p_fecha_produccion)
         OR (IFNULL(p_modo_atrasada, 0) = 1 AND DATE(p.fecha_soldado) < p_fecha_produccion
             AND (p_fecha_captura IS NULL OR DATE(p.f_crear) = p_fecha_captura)
             AND NOT EXISTS (SELECT 1 FROM DodoM_cliente_uniones_envio_det d JOIN DodoM_cliente_uniones_envio_lote l ON l.id_envio_lote = d.id_envio_lote
                              WHERE d.id_union = p.id_union AND l.id_asunto = p_id_asunto)));
    CALL sp_cliente_uniones_dwir(p_id_asunto, p_fecha_produccion, p_reutilizar_dwir_dia, v_pref, v_prop, v_ult);
    CALL sp_cliente_uniones_construir_weld_progress(p_id_asunto, v_prop);
    IF IFNULL(p_confirmar_dwir, 0) = 1 AND (SELECT COUNT(*) FROM tmp_wp) > 0 THEN
        CALL sp_cliente_uniones_registrar_lote(p_id_asunto, IF(IFNULL(p_modo_atrasada, 0) = 1, 'PRODUCCION_ATRASADA', 'PRODUCCION_FECHA'),
                                               p_fecha_produccion, p_nombre_fichero, p_ruta_fichero, v_prop, p_e_crear, 'ENVIO', v_lote);
    END IF;
    SELECT p_fecha_produccion AS fecha_produccion, (SELECT COUNT(*) FROM tmp_wp) AS total_enviadas, v_pref AS dwir_prefijo,
           v_prop AS dwir_propuesto, v_ult AS dwir_ultimo_usado, v_lote AS id_envio_lote,
           (SELECT COUNT(*) FROM tmp_wp WHERE aporte_varilla > 0 AND `FILLER MTL TRACE1` = '') AS total_sin_colada_trace1,
           (SELECT COUNT(*) FROM tmp_wp WHERE aporte_electrodo > 0 AND `FILLER MTL TRACE2` = '') AS total_sin_colada_trace2,
           p_nombre_fichero AS nombre_fichero, p_ruta_fichero AS ruta_fichero, IFNULL(p_modo_atrasada, 0) AS modo_atrasada;
    SELECT `ISO Number`, `Spool No.`, `Weld No.`, `Rev No.`, `Weld Cat`, `Weld Type`, `Dia inch`, `Thickness`, `Material Type`, `Cutting Date`,
           `Beveling Date`, `Fitup Date`, `Preheat Date`, `Weld Date`, `DWIR No.`, `Sub-Contractor`, `Rework Code`, `Weldpoint No.`, `WPS No.`,
           `Welder`, `Weld Direction`, `Root`, `Heat`, `Fill`, `Cap`, `FILLER MTL TRACE1`, `FILLER MTL TRACE2`, `WELDING PROCESS`,
           `FILLER MTL TRACE3`, `Error`
      FROM tmp_wp ORDER BY `ISO Number`, `Weld No.`;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
END $$

-- Reenvío de las uniones que el control marcó como resueltas para reenvío.
DROP PROCEDURE IF EXISTS sp_cliente_uniones_generar_dataset_reenvio_resueltas $$
CREATE PROCEDURE sp_cliente_uniones_generar_dataset_reenvio_resueltas(IN p_id_asunto INT, IN p_nombre_fichero VARCHAR(255), IN p_ruta_fichero VARCHAR(500),
                                                                      IN p_e_crear VARCHAR(50), IN p_confirmar_dwir TINYINT, IN p_reutilizar_dwir_dia TINYINT)
BEGIN
    DECLARE v_pref VARCHAR(50);
    DECLARE v_prop VARCHAR(50);
    DECLARE v_ult VARCHAR(50);
    DECLARE v_lote BIGINT DEFAULT NULL;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
    CREATE TEMPORARY TABLE tmp_wp_sel (id_union INT PRIMARY KEY);
    INSERT IGNORE INTO tmp_wp_sel
    SELECT c.id_union FROM DodoM_cliente_uniones_control c
     WHERE c.id_asunto = p_id_asunto AND c.estado_control = 'PENDIENTE_REENVIO' AND c.motivo_pendiente = 'RESUELTA_PARA_REENVIO';
    CALL sp_cliente_uniones_dwir(p_id_asunto, CURDATE(), p_reutilizar_dwir_dia, v_pref, v_prop, v_ult);
    CALL sp_cliente_uniones_construir_weld_progress(p_id_asunto, v_prop);
    IF IFNULL(p_confirmar_dwir, 0) = 1 AND (SELECT COUNT(*) FROM tmp_wp) > 0 THEN
        CALL sp_cliente_uniones_registrar_lote(p_id_asunto, 'REENVIO_RESUELTAS', CURDATE(), p_nombre_fichero, p_ruta_fichero, v_prop, p_e_crear, 'REENVIO', v_lote);
    END IF;
    SELECT CURDATE() AS fecha_produccion, (SELECT COUNT(*) FROM tmp_wp) AS total_enviadas, v_pref AS dwir_prefijo, v_prop AS dwir_propuesto,
           v_ult AS dwir_ultimo_usado, v_lote AS id_envio_lote,
           (SELECT COUNT(*) FROM tmp_wp WHERE aporte_varilla > 0 AND `FILLER MTL TRACE1` = '') AS total_sin_colada_trace1,
           (SELECT COUNT(*) FROM tmp_wp WHERE aporte_electrodo > 0 AND `FILLER MTL TRACE2` = '') AS total_sin_colada_trace2;
    SELECT `ISO Number`, `Spool No.`, `Weld No.`, `Rev No.`, `Weld Cat`, `Weld Type`, `Dia inch`, `Thickness`, `Material Type`, `Cutting Date`,
           `Beveling Date`, `Fitup Date`, `Preheat Date`, `Weld Date`, `DWIR No.`, `Sub-Contractor`, `Rework Code`, `Weldpoint No.`, `WPS No.`,
           `Welder`, `Weld Direction`, `Root`, `Heat`, `Fill`, `Cap`, `FILLER MTL TRACE1`, `FILLER MTL TRACE2`, `WELDING PROCESS`,
           `FILLER MTL TRACE3`, `Error`
      FROM tmp_wp ORDER BY `ISO Number`, `Weld No.`;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
END $$

-- Comparación con el fichero de referencia: uniones soldadas que no están en él
-- (igual que el camino deduplicado del formulario), con registro del lote de envío.
DROP PROCEDURE IF EXISTS sp_cliente_uniones_generar_dataset_envio $$
CREATE PROCEDURE sp_cliente_uniones_generar_dataset_envio(IN p_id_asunto INT, IN p_modo_comparacion VARCHAR(50), IN p_id_fichero_ref BIGINT,
                                                          IN p_tabla_ids VARCHAR(128), IN p_tabla_csv VARCHAR(128), IN p_f_corte_desde DATETIME,
                                                          IN p_f_corte_hasta DATETIME, IN p_incluye_trabajos_otros_dias TINYINT,
                                                          IN p_nombre_fichero VARCHAR(255), IN p_ruta_fichero VARCHAR(500),
                                                          IN p_fichero_fuente_cliente VARCHAR(500), IN p_e_crear VARCHAR(50))
BEGIN
    DECLARE v_lote BIGINT DEFAULT NULL;
    DROP TEMPORARY TABLE IF EXISTS tmp_uniones_fichero_ref;
    CREATE TEMPORARY TABLE tmp_uniones_fichero_ref (id_union INT UNSIGNED NOT NULL, PRIMARY KEY (id_union)) ENGINE=InnoDB;
    IF (SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN (p_tabla_csv, p_tabla_ids)) = 2 THEN
        SET @env_sql = CONCAT('INSERT IGNORE INTO tmp_uniones_fichero_ref (id_union) SELECT DISTINCT d.id_union FROM `', REPLACE(p_tabla_ids, '`', '``'),
                              '` d INNER JOIN `', REPLACE(p_tabla_csv, '`', '``'), '` c ON c.id_desglose_csv = d.id_desglose_csv ',
                              'WHERE c.id_fichero = ', CAST(IFNULL(p_id_fichero_ref, 0) AS CHAR), ' AND d.id_union IS NOT NULL');
        PREPARE st_env FROM @env_sql;
        EXECUTE st_env;
        DEALLOCATE PREPARE st_env;
    END IF;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
    CREATE TEMPORARY TABLE tmp_wp_sel (id_union INT PRIMARY KEY);
    INSERT IGNORE INTO tmp_wp_sel
    SELECT p.id_union FROM gstpr_wm_datos_produccion_union p
      JOIN gstpr_wm_uniones u ON u.id_union = p.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN tmp_uniones_fichero_ref fr ON fr.id_union = u.id_union
     WHERE p.f_eliminar IS NULL AND p.fecha_soldado IS NOT NULL AND fr.id_union IS NULL
       AND (IFNULL(p_incluye_trabajos_otros_dias, 1) = 1 OR p.fecha_soldado BETWEEN p_f_corte_desde AND p_f_corte_hasta);
    CALL sp_cliente_uniones_construir_weld_progress(p_id_asunto, NULL);
    IF (SELECT COUNT(*) FROM tmp_wp) > 0 THEN
        CALL sp_cliente_uniones_registrar_lote(p_id_asunto, CONCAT('ENVIO_', IFNULL(p_modo_comparacion, 'ULTIMO_DESCARGADO')), DATE(p_f_corte_desde),
                                               p_nombre_fichero, p_ruta_fichero, NULL, p_e_crear, 'ALTA', v_lote);
    END IF;
    SELECT IFNULL(p_modo_comparacion, 'ULTIMO_DESCARGADO') AS modo_ejecucion, (SELECT COUNT(*) FROM tmp_wp) AS total_enviadas,
           (SELECT COUNT(*) FROM tmp_uniones_fichero_ref) AS total_fichero_ref, v_lote AS id_envio_lote,
           p_nombre_fichero AS nombre_fichero, p_ruta_fichero AS ruta_fichero, p_fichero_fuente_cliente AS fichero_fuente_cliente;
    SELECT `ISO Number`, `Spool No.`, `Weld No.`, `Rev No.`, `Weld Cat`, `Weld Type`, `Dia inch`, `Thickness`, `Material Type`, `Cutting Date`,
           `Beveling Date`, `Fitup Date`, `Preheat Date`, `Weld Date`, `DWIR No.`, `Sub-Contractor`, `Rework Code`, `Weldpoint No.`, `WPS No.`,
           `Welder`, `Weld Direction`, `Root`, `Heat`, `Fill`, `Cap`, `FILLER MTL TRACE1`, `FILLER MTL TRACE2`, `WELDING PROCESS`,
           `FILLER MTL TRACE3`, `Error`
      FROM tmp_wp ORDER BY `ISO Number`, `Weld No.`;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp;
    DROP TEMPORARY TABLE IF EXISTS tmp_wp_sel;
    DROP TEMPORARY TABLE IF EXISTS tmp_uniones_fichero_ref;
END $$

-- =============================================================================
-- SPOOLS Y BRIDADAS PARA EL CLIENTE (Erection Progress / Flange Joint Progress)
-- Lotes de solicitud de spools: DodoM_cliente_spools_envio_lote / _envio_det.
-- =============================================================================

DROP PROCEDURE IF EXISTS sp_cliente_spools_obtener_fechas_export $$
CREATE PROCEDURE sp_cliente_spools_obtener_fechas_export(IN p_id_asunto INT)
BEGIN
    SELECT t.id_tramo, i.cod_isometrico AS iso_number, t.cod_tramo AS spool_no,
           MAX(IF(f.id_etapa_produccion = 15, f.f_etapa, NULL)) AS fecha_erected,
           MAX(IF(f.id_etapa_produccion = 19, f.f_etapa, NULL)) AS fecha_welded_bolt,
           MAX(IF(f.id_etapa_produccion = 20, f.f_etapa, NULL)) AS fecha_supported,
           MAX(IF(f.id_etapa_produccion IN (24, 25), f.f_etapa, NULL)) AS fecha_to_site,
           MAX(IF(f.id_etapa_produccion IN (22, 23), f.f_etapa, NULL)) AS fecha_fabricated,
           MAX(IF(f.id_etapa_produccion IN (24, 25), f.f_etapa, NULL)) AS fecha_shipment_date
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN DodoM_tramos_fechas_datos f ON f.id_tramo = t.id_tramo AND f.f_eliminar IS NULL AND DATE(f.f_etapa) <= CURDATE()
     WHERE t.f_eliminar IS NULL AND UPPER(TRIM(t.cod_tramo)) <> 'SP00'
     GROUP BY t.id_tramo, i.cod_isometrico, t.cod_tramo
     ORDER BY i.cod_isometrico, t.cod_tramo;
END $$

DROP PROCEDURE IF EXISTS sp_cliente_spools_ultimo_lote_abierto $$
CREATE PROCEDURE sp_cliente_spools_ultimo_lote_abierto(IN p_id_asunto INT)
BEGIN
    SELECT l.id_envio_lote_spool, l.fecha_referencia, l.nombre_fichero, l.ruta_fichero, l.total_spools, l.f_crear
      FROM DodoM_cliente_spools_envio_lote l
     WHERE l.id_asunto = p_id_asunto AND l.estado_lote = 'ABIERTO'
     ORDER BY l.id_envio_lote_spool DESC LIMIT 1;
END $$

DROP PROCEDURE IF EXISTS sp_cliente_spools_listar_det_lote $$
CREATE PROCEDURE sp_cliente_spools_listar_det_lote(IN p_id_envio_lote_spool BIGINT)
BEGIN
    SELECT d.id_envio_det_spool, d.id_envio_lote_spool, d.id_tramo, d.iso_number, d.spool_no, d.motivo_inclusion,
           d.en_plantilla, d.estado_reconciliacion, d.motivo_sistema, d.motivo_no_devuelto,
           d.fecha_erected, d.fecha_welded_bolt, d.fecha_supported, d.fecha_to_site
      FROM DodoM_cliente_spools_envio_det d
     WHERE d.id_envio_lote_spool = p_id_envio_lote_spool
     ORDER BY d.iso_number, d.spool_no;
END $$

-- Tabla de control del importador para el asunto y el tipo de fichero, como
-- importacion_datos_cliente.ObtenerNombresTablasControlImportacion:
-- DodoM_import_<asunto saneado>_<tipo>_<sufijo> (csv / ids).
DROP FUNCTION IF EXISTS fn_import_tabla_control $$
CREATE FUNCTION fn_import_tabla_control(p_id_asunto INT, p_cod_tipo VARCHAR(20), p_sufijo VARCHAR(10)) RETURNS VARCHAR(128)
READS SQL DATA
BEGIN
    DECLARE v_base VARCHAR(255);
    SELECT LOWER(TRIM(a.asunto)) INTO v_base FROM asuntos a WHERE a.id_asunto = p_id_asunto LIMIT 1;
    SET v_base = TRIM(BOTH '_' FROM REGEXP_REPLACE(REGEXP_REPLACE(IFNULL(v_base, ''), '[^a-z0-9_]', '_'), '_+', '_'));
    IF v_base = '' THEN SET v_base = CAST(p_id_asunto AS CHAR); END IF;
    IF v_base REGEXP '^[0-9]' THEN SET v_base = CONCAT('v_', v_base); END IF;
    RETURN CONCAT('DodoM_import_', LEFT(v_base, 32), '_', LOWER(p_cod_tipo), '_', p_sufijo);
END $$

-- Último fichero importado del asunto de un tipo (WDUMP / SDUMP / FJDUMP); NULL si no hay.
DROP FUNCTION IF EXISTS fn_import_ultimo_fichero $$
CREATE FUNCTION fn_import_ultimo_fichero(p_id_asunto INT, p_cod_tipo VARCHAR(20)) RETURNS BIGINT
READS SQL DATA
BEGIN
    RETURN (SELECT MAX(f.id_fichero_csv) FROM dodoM_import_ficheros f
              JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero AND UPPER(TRIM(tf.cod_tipo_fichero)) = UPPER(p_cod_tipo)
             WHERE f.id_asunto = p_id_asunto);
END $$

-- Solicitud de spools (fichero 1, GenerateTemplateThroughExcel): spools con hito en BD
-- (erected / welded bolt / supported / to site) que aún no figuran así en el último SDUMP
-- descargado del asunto: el spool no viene en él, o viene sin la fecha de alguno de sus hitos.
-- Con p_confirmar = 1 queda el lote ABIERTO con su detalle.
DROP PROCEDURE IF EXISTS sp_cliente_spools_generar_dataset_solicitud $$
CREATE PROCEDURE sp_cliente_spools_generar_dataset_solicitud(IN p_id_asunto INT, IN p_fecha_referencia DATE, IN p_nombre_fichero VARCHAR(255),
                                                             IN p_ruta_fichero VARCHAR(500), IN p_e_crear VARCHAR(50), IN p_confirmar TINYINT)
BEGIN
    DECLARE v_lote BIGINT DEFAULT NULL;
    DECLARE v_idf BIGINT DEFAULT fn_import_ultimo_fichero(p_id_asunto, 'SDUMP');
    DECLARE v_csv VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'SDUMP', 'csv');
    DECLARE v_ids VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'SDUMP', 'ids');
    DROP TEMPORARY TABLE IF EXISTS tmp_sp_sdump;
    CREATE TEMPORARY TABLE tmp_sp_sdump (id_tramo INT PRIMARY KEY, erected TINYINT, welded_bolt TINYINT, supported TINYINT, to_site TINYINT);
    IF v_idf IS NOT NULL AND (SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()
                               AND TABLE_NAME = v_ids AND COLUMN_NAME = 'id_tramo') = 1 THEN
        SELECT CONCAT('INSERT IGNORE INTO tmp_sp_sdump SELECT d.id_tramo',
                      GROUP_CONCAT(IF(c.COLUMN_NAME IS NULL, ', 0', CONCAT(', MAX(NULLIF(TRIM(c.`', c.COLUMN_NAME, '`), '''') IS NOT NULL)')) ORDER BY h.n SEPARATOR ''),
                      ' FROM `', v_csv, '` c JOIN `', v_ids, '` d ON d.id_desglose_csv = c.id_desglose_csv',
                      ' WHERE c.id_fichero = ', v_idf, ' AND d.id_tramo IS NOT NULL GROUP BY d.id_tramo')
          INTO @sd_sql
          FROM (SELECT 1 AS n, 'ERECTED' AS col UNION ALL SELECT 2, 'WELDED_BOLT' UNION ALL SELECT 3, 'SUPPORTED' UNION ALL SELECT 4, 'TO_SITE') h
          LEFT JOIN information_schema.COLUMNS c ON c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = v_csv AND c.COLUMN_NAME = h.col;
        PREPARE st_sd FROM @sd_sql;
        EXECUTE st_sd;
        DEALLOCATE PREPARE st_sd;
    END IF;
    DROP TEMPORARY TABLE IF EXISTS tmp_sp_sol;
    CREATE TEMPORARY TABLE tmp_sp_sol AS
    SELECT t.id_tramo, i.cod_isometrico AS iso_number, t.cod_tramo AS spool_no,
           MAX(IF(f.id_etapa_produccion = 15, DATE(f.f_etapa), NULL)) AS fecha_erected,
           MAX(IF(f.id_etapa_produccion = 19, DATE(f.f_etapa), NULL)) AS fecha_welded_bolt,
           MAX(IF(f.id_etapa_produccion = 20, DATE(f.f_etapa), NULL)) AS fecha_supported,
           MAX(IF(f.id_etapa_produccion IN (24, 25), DATE(f.f_etapa), NULL)) AS fecha_to_site,
           IF(MAX(sd.id_tramo) IS NULL, 'NO_EN_ULTIMO_SDUMP', 'HITO_PENDIENTE_EN_SDUMP') AS motivo_inclusion
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      JOIN DodoM_tramos_fechas_datos f ON f.id_tramo = t.id_tramo AND f.f_eliminar IS NULL AND f.id_etapa_produccion IN (15, 19, 20, 24, 25)
           AND DATE(f.f_etapa) <= IFNULL(p_fecha_referencia, CURDATE())
      LEFT JOIN tmp_sp_sdump sd ON sd.id_tramo = t.id_tramo
     WHERE t.f_eliminar IS NULL AND UPPER(TRIM(t.cod_tramo)) <> 'SP00'
     GROUP BY t.id_tramo, i.cod_isometrico, t.cod_tramo;
    DELETE s FROM tmp_sp_sol s JOIN tmp_sp_sdump sd ON sd.id_tramo = s.id_tramo
     WHERE (s.fecha_erected IS NULL OR sd.erected = 1) AND (s.fecha_welded_bolt IS NULL OR sd.welded_bolt = 1)
       AND (s.fecha_supported IS NULL OR sd.supported = 1) AND (s.fecha_to_site IS NULL OR sd.to_site = 1);
    IF IFNULL(p_confirmar, 0) = 1 AND (SELECT COUNT(*) FROM tmp_sp_sol) > 0 THEN
        INSERT INTO DodoM_cliente_spools_envio_lote (id_asunto, fecha_referencia, nombre_fichero, ruta_fichero, estado_lote, total_spools, f_crear, e_crear)
        VALUES (p_id_asunto, p_fecha_referencia, p_nombre_fichero, p_ruta_fichero, 'ABIERTO', (SELECT COUNT(*) FROM tmp_sp_sol), NOW(), p_e_crear);
        SET v_lote = LAST_INSERT_ID();
        INSERT INTO DodoM_cliente_spools_envio_det (id_envio_lote_spool, id_tramo, iso_number, spool_no, motivo_inclusion, en_plantilla,
                                                    estado_reconciliacion, fecha_erected, fecha_welded_bolt, fecha_supported, fecha_to_site, f_crear, e_crear)
        SELECT v_lote, id_tramo, iso_number, spool_no, motivo_inclusion, 0, 'PENDIENTE', fecha_erected, fecha_welded_bolt, fecha_supported,
               fecha_to_site, NOW(), p_e_crear FROM tmp_sp_sol;
    END IF;
    SELECT p_fecha_referencia AS fecha_referencia, (SELECT COUNT(*) FROM tmp_sp_sol) AS total_spools, v_lote AS id_envio_lote_spool,
           p_nombre_fichero AS nombre_fichero, p_ruta_fichero AS ruta_fichero, v_idf AS id_fichero_sdump_ultimo;
    SELECT iso_number AS `ISO NUMBER`, spool_no AS `SPOOL NO`, id_tramo, motivo_inclusion, fecha_erected, fecha_welded_bolt, fecha_supported, fecha_to_site
      FROM tmp_sp_sol ORDER BY iso_number, spool_no;
    DROP TEMPORARY TABLE IF EXISTS tmp_sp_sol;
    DROP TEMPORARY TABLE IF EXISTS tmp_sp_sdump;
END $$

DROP PROCEDURE IF EXISTS sp_cliente_spools_actualizar_det_reconciliacion $$
CREATE PROCEDURE sp_cliente_spools_actualizar_det_reconciliacion(IN p_id BIGINT, IN p_en_plantilla TINYINT, IN p_estado VARCHAR(50),
                                                                 IN p_motivo_sistema VARCHAR(500), IN p_motivo_no_devuelto VARCHAR(500),
                                                                 IN p_fe DATE, IN p_fw DATE, IN p_fs DATE, IN p_ft DATE, IN p_e_mod VARCHAR(50))
BEGIN
    UPDATE DodoM_cliente_spools_envio_det
       SET en_plantilla = IFNULL(p_en_plantilla, 0), estado_reconciliacion = p_estado, motivo_sistema = p_motivo_sistema,
           motivo_no_devuelto = IFNULL(p_motivo_no_devuelto, motivo_no_devuelto),
           fecha_erected = p_fe, fecha_welded_bolt = p_fw, fecha_supported = p_fs, fecha_to_site = p_ft,
           f_mod = NOW(), e_mod = p_e_mod
     WHERE id_envio_det_spool = p_id;
    SELECT ROW_COUNT() AS filas;
END $$

DROP PROCEDURE IF EXISTS sp_cliente_spools_cerrar_reconciliacion_plantilla $$
CREATE PROCEDURE sp_cliente_spools_cerrar_reconciliacion_plantilla(IN p_id BIGINT, IN p_nom_pl VARCHAR(255), IN p_ruta_pl VARCHAR(500),
                                                                   IN p_nom_re VARCHAR(255), IN p_ruta_re VARCHAR(500), IN p_tot_pl INT,
                                                                   IN p_tot_nd INT, IN p_e_mod VARCHAR(50))
BEGIN
    UPDATE DodoM_cliente_spools_envio_lote
       SET estado_lote = 'CERRADO', nombre_plantilla = p_nom_pl, ruta_plantilla = p_ruta_pl, nombre_relleno = p_nom_re,
           ruta_relleno = p_ruta_re, total_plantilla = p_tot_pl, total_no_devueltos = p_tot_nd, f_mod = NOW(), e_mod = p_e_mod
     WHERE id_envio_lote_spool = p_id;
    SELECT ROW_COUNT() AS filas;
END $$

-- Solicitud de uniones bridadas (fichero 1): uniones con fecha de apriete en BD cuyo Joint Date
-- aún no figura en el último FJDUMP descargado del asunto (la unión no viene en él o viene sin
-- Joint Date). Devuelve también el id de ese FJDUMP.
DROP PROCEDURE IF EXISTS sp_cliente_bridadas_generar_dataset_solicitud $$
CREATE PROCEDURE sp_cliente_bridadas_generar_dataset_solicitud(IN p_id_asunto INT)
BEGIN
    DECLARE v_idf BIGINT DEFAULT fn_import_ultimo_fichero(p_id_asunto, 'FJDUMP');
    DECLARE v_csv VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'FJDUMP', 'csv');
    DECLARE v_ids VARCHAR(128) DEFAULT fn_import_tabla_control(p_id_asunto, 'FJDUMP', 'ids');
    DROP TEMPORARY TABLE IF EXISTS tmp_fj_dump;
    CREATE TEMPORARY TABLE tmp_fj_dump (id_union INT PRIMARY KEY);
    IF v_idf IS NOT NULL
       AND (SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = v_ids AND COLUMN_NAME = 'id_union') = 1
       AND (SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = v_csv AND COLUMN_NAME = 'Joint_Date') = 1 THEN
        SET @fj_sql = CONCAT('INSERT IGNORE INTO tmp_fj_dump SELECT DISTINCT d.id_union FROM `', v_csv, '` c JOIN `', v_ids,
                             '` d ON d.id_desglose_csv = c.id_desglose_csv WHERE c.id_fichero = ', v_idf,
                             ' AND d.id_union IS NOT NULL AND NULLIF(TRIM(c.Joint_Date), '''') IS NOT NULL');
        PREPARE st_fj FROM @fj_sql;
        EXECUTE st_fj;
        DEALLOCATE PREPARE st_fj;
    END IF;
    DROP TEMPORARY TABLE IF EXISTS tmp_fj;
    CREATE TEMPORARY TABLE tmp_fj AS
    SELECT u.id_union, i.cod_isometrico, u.cod_union, MAX(p.fecha_apriete) AS fecha_apriete
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL AND p.fecha_apriete IS NOT NULL AND YEAR(p.fecha_apriete) > 1
     WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
       AND NOT EXISTS (SELECT 1 FROM tmp_fj_dump fd WHERE fd.id_union = u.id_union)
     GROUP BY u.id_union, i.cod_isometrico, u.cod_union;
    SELECT (SELECT COUNT(*) FROM tmp_fj) AS total_solicitud, v_idf AS id_fichero_fjdump_ultimo;
    SELECT cod_isometrico AS `ISO NUMBER`, cod_union AS `FLANGE NO`, DATE_FORMAT(fecha_apriete, '%d-%b-%Y') AS `JOINT DATE`, id_union
      FROM tmp_fj ORDER BY cod_isometrico, cod_union;
    DROP TEMPORARY TABLE IF EXISTS tmp_fj;
    DROP TEMPORARY TABLE IF EXISTS tmp_fj_dump;
END $$

-- Datos de apriete para rellenar el Flange Joint Progress del cliente.
DROP PROCEDURE IF EXISTS sp_cliente_bridadas_dataset_relleno_fichero $$
CREATE PROCEDURE sp_cliente_bridadas_dataset_relleno_fichero(IN p_id_asunto INT)
BEGIN
    SELECT u.id_union, i.cod_isometrico AS iso_number, u.cod_union AS bt_no,
           IFNULL(DATE_FORMAT(MAX(p.fecha_apriete), '%d-%b-%Y'), '') AS joint_date,
           '' AS report_nbr,
           IFNULL(MAX(TRIM(CONCAT(IFNULL(e.nombre, ''), ' ', IFNULL(e.apellidos, '')))), IFNULL(CAST(MAX(p.mont_apriete1) AS CHAR), '')) AS jointer,
           '' AS tag_nbr, '' AS tightening_tool_id
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL AND p.fecha_apriete IS NOT NULL AND YEAR(p.fecha_apriete) > 1
      LEFT JOIN empleados e ON e.cod_empleado = p.mont_apriete1
     WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL
     GROUP BY u.id_union, i.cod_isometrico, u.cod_union
     ORDER BY i.cod_isometrico, u.cod_union;
END $$

-- =============================================================================
-- IMPORTADOR (importacion_datos_cliente): filas base que faltan por asunto
-- =============================================================================
DROP PROCEDURE IF EXISTS sp_importador_rellenar_estados_iniciales_pre $$
CREATE PROCEDURE sp_importador_rellenar_estados_iniciales_pre(IN p_id_asunto INT, IN p_e_crear VARCHAR(50))
BEGIN
    INSERT INTO gstpr_wm_datos_estados_isometrico (id_isometrico, id_estado_activo, id_estado_fabricacion, id_estado_ensayo,
                f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear)
    SELECT i.id_isometrico, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), p_e_crear
      FROM gstpr_wm_isometricos i
      LEFT JOIN gstpr_wm_datos_estados_isometrico si ON si.id_isometrico = i.id_isometrico AND si.f_eliminar IS NULL
     WHERE i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto AND si.id_estado_isometrico IS NULL;
    INSERT INTO gstpr_wm_datos_estados_tramo (id_tramo, id_estado_activo, id_estado_fabricacion, id_estado_ensayo,
                f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear)
    SELECT t.id_tramo, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), p_e_crear
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_estados_tramo st ON st.id_tramo = t.id_tramo AND st.f_eliminar IS NULL
     WHERE t.f_eliminar IS NULL AND st.id_estado_tramo IS NULL;
    INSERT INTO gstpr_wm_datos_estados_union (id_union, id_estado_activo, id_estado_fabricacion, id_estado_ensayo,
                f_estado_activo, f_estado_fabricacion, f_estado_ensayo, f_crear, e_crear)
    SELECT u.id_union, 1, 1, 1, NOW(), NOW(), NOW(), NOW(), p_e_crear
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_estados_union su ON su.id_union = u.id_union AND su.f_eliminar IS NULL
     WHERE u.f_eliminar IS NULL AND su.id_estado_union IS NULL;
END $$

DROP PROCEDURE IF EXISTS sp_importador_rellenar_caracteristicas_generales_pre $$
CREATE PROCEDURE sp_importador_rellenar_caracteristicas_generales_pre(IN p_id_asunto INT, IN p_e_crear VARCHAR(50))
BEGIN
    INSERT INTO gstpr_wm_datos_caracteristicas_isometrico_generales (id_isometrico, f_crear, e_crear)
    SELECT i.id_isometrico, NOW(), p_e_crear
      FROM gstpr_wm_isometricos i
      LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales ci ON ci.id_isometrico = i.id_isometrico AND ci.f_eliminar IS NULL
     WHERE i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto AND ci.id_datos_caracteristicas_isometrico IS NULL;
    INSERT INTO gstpr_wm_datos_caracteristicas_tramo_generales (id_tramo, f_crear, e_crear)
    SELECT t.id_tramo, NOW(), p_e_crear
      FROM gstpr_wm_tramos t
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_caracteristicas_tramo_generales ct ON ct.id_tramo = t.id_tramo AND ct.f_eliminar IS NULL
     WHERE t.f_eliminar IS NULL AND ct.id_datos_caracteristicas_tramo IS NULL;
    INSERT INTO gstpr_wm_datos_caracteristicas_union_generales (id_union, f_crear, e_crear)
    SELECT u.id_union, NOW(), p_e_crear
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales cu ON cu.id_union = u.id_union AND cu.f_eliminar IS NULL
     WHERE u.f_eliminar IS NULL AND cu.id_datos_caracteristicas_union IS NULL;
END $$

DROP PROCEDURE IF EXISTS sp_importador_rellenar_produccion_union_pre $$
CREATE PROCEDURE sp_importador_rellenar_produccion_union_pre(IN p_id_asunto INT, IN p_e_crear VARCHAR(50))
BEGIN
    INSERT INTO gstpr_wm_datos_produccion_union (id_union, f_crear, e_crear)
    SELECT u.id_union, NOW(), p_e_crear
      FROM gstpr_wm_uniones u
      JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = p_id_asunto
      LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
     WHERE u.f_eliminar IS NULL AND p.id_union IS NULL;
END $$

-- Preflight de la fase 2: bloques GLOBAL, CASAMIENTO_IDS_RESUMEN/DETALLE,
-- DESTINO_RESUMEN/DETALLE y DICCIONARIO_DIAGNOSTICO (o ERROR) sobre el staging del
-- fichero (p_tabla_csv) y su tabla de control de ids (p_tabla_ids). Recorre los ids con
-- cur_ids y los destinos del diccionario con cur_dest.
DROP PROCEDURE IF EXISTS sp_preflight_importacion $$
CREATE PROCEDURE sp_preflight_importacion(IN p_id_asunto INT, IN p_id_fichero BIGINT, IN p_tabla_csv VARCHAR(128), IN p_tabla_ids VARCHAR(128))
proc: BEGIN
    DECLARE v_fin INT DEFAULT 0;
    DECLARE v_col VARCHAR(64);
    DECLARE v_tabla VARCHAR(128);
    DECLARE v_n_csv BIGINT DEFAULT 0;
    DECLARE cur_ids CURSOR FOR SELECT c.COLUMN_NAME FROM information_schema.COLUMNS c
                                WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = p_tabla_ids
                                  AND c.COLUMN_NAME IN ('id_isometrico', 'id_tramo', 'id_union') ORDER BY c.ORDINAL_POSITION;
    DECLARE cur_dest CURSOR FOR SELECT DISTINCT TRIM(d.tabla_destino) FROM dodoM_import_diccionario d
                                 WHERE d.id_asunto = p_id_asunto AND IFNULL(TRIM(d.tabla_destino), '') <> '';
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET v_fin = 1;

    IF (SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN (p_tabla_csv, p_tabla_ids)) < 2 THEN
        SELECT 'ERROR' AS estado, CONCAT('No existen las tablas de control ', IFNULL(p_tabla_csv, '?'), ' / ', IFNULL(p_tabla_ids, '?'), '.') AS detalle;
        LEAVE proc;
    END IF;

    DROP TEMPORARY TABLE IF EXISTS tmp_preflight_ids;
    CREATE TEMPORARY TABLE tmp_preflight_ids (id_desglose_csv BIGINT PRIMARY KEY, id_isometrico INT, id_tramo INT, id_union INT);
    SET @pf_sql = CONCAT('INSERT INTO tmp_preflight_ids (id_desglose_csv, id_isometrico, id_tramo, id_union) ',
                         'SELECT c.id_desglose_csv, MAX(d.id_isometrico), MAX(d.id_tramo), MAX(d.id_union) FROM `', REPLACE(p_tabla_csv, '`', '``'),
                         '` c LEFT JOIN `', REPLACE(p_tabla_ids, '`', '``'), '` d ON d.id_desglose_csv = c.id_desglose_csv ',
                         'WHERE c.id_fichero = ', CAST(p_id_fichero AS CHAR), ' GROUP BY c.id_desglose_csv');
    PREPARE st_pf FROM @pf_sql;
    EXECUTE st_pf;
    DEALLOCATE PREPARE st_pf;
    SELECT COUNT(*) INTO v_n_csv FROM tmp_preflight_ids;

    SELECT 'GLOBAL' AS bloque, p_id_asunto AS id_asunto, p_id_fichero AS id_fichero, p_tabla_csv AS tabla_csv, p_tabla_ids AS tabla_ids,
           v_n_csv AS filas_fichero, IF(v_n_csv > 0, 'OK', 'SIN_FILAS') AS estado;

    DROP TEMPORARY TABLE IF EXISTS tmp_pf_res;
    CREATE TEMPORARY TABLE tmp_pf_res (nivel VARCHAR(30), casadas BIGINT, sin_casar BIGINT);
    OPEN cur_ids;
    bucle_ids: LOOP
        FETCH cur_ids INTO v_col;
        IF v_fin = 1 THEN LEAVE bucle_ids; END IF;
        SET @pf_sql = CONCAT('INSERT INTO tmp_pf_res SELECT ''', v_col, ''', SUM(', v_col, ' IS NOT NULL), SUM(', v_col, ' IS NULL) FROM tmp_preflight_ids');
        PREPARE st_pf FROM @pf_sql;
        EXECUTE st_pf;
        DEALLOCATE PREPARE st_pf;
    END LOOP;
    CLOSE cur_ids;
    SET v_fin = 0;
    SELECT 'CASAMIENTO_IDS_RESUMEN' AS bloque, nivel, IFNULL(casadas, 0) AS casadas, IFNULL(sin_casar, 0) AS sin_casar FROM tmp_pf_res;
    SELECT 'CASAMIENTO_IDS_DETALLE' AS bloque, id_desglose_csv, id_isometrico, id_tramo, id_union,
           CASE WHEN id_isometrico IS NULL THEN 'ISOMETRICO_NUEVO' WHEN id_tramo IS NULL THEN 'TRAMO_NUEVO'
                WHEN id_union IS NULL THEN 'UNION_NUEVA' ELSE 'CASADA' END AS estado
      FROM tmp_preflight_ids ORDER BY id_desglose_csv LIMIT 5000;

    DROP TEMPORARY TABLE IF EXISTS tmp_pf_dest;
    CREATE TEMPORARY TABLE tmp_pf_dest (tabla_destino VARCHAR(128), existe TINYINT, filas BIGINT);
    OPEN cur_dest;
    bucle_dest: LOOP
        FETCH cur_dest INTO v_tabla;
        IF v_fin = 1 THEN LEAVE bucle_dest; END IF;
        INSERT INTO tmp_pf_dest
        SELECT v_tabla, COUNT(*), IFNULL(MAX(t.TABLE_ROWS), 0) FROM information_schema.TABLES t
         WHERE t.TABLE_SCHEMA = DATABASE() AND t.TABLE_NAME = v_tabla;
    END LOOP;
    CLOSE cur_dest;
    SELECT 'DESTINO_RESUMEN' AS bloque, COUNT(*) AS tablas_destino, IFNULL(SUM(existe = 1), 0) AS existentes, IFNULL(SUM(existe = 0), 0) AS inexistentes FROM tmp_pf_dest;
    SELECT 'DESTINO_DETALLE' AS bloque, tabla_destino, existe, filas FROM tmp_pf_dest ORDER BY tabla_destino;
    SELECT 'DICCIONARIO_DIAGNOSTICO' AS bloque, d.*,
           IF(EXISTS (SELECT 1 FROM information_schema.COLUMNS c WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = TRIM(d.tabla_destino)
                      AND c.COLUMN_NAME = TRIM(d.columna_destino)), 'OK', 'COLUMNA_DESTINO_INEXISTENTE') AS diagnostico
      FROM dodoM_import_diccionario d WHERE d.id_asunto = p_id_asunto;
    DROP TEMPORARY TABLE IF EXISTS tmp_pf_dest;
    DROP TEMPORARY TABLE IF EXISTS tmp_pf_res;
    DROP TEMPORARY TABLE IF EXISTS tmp_preflight_ids;
END $$

-- =============================================================================
-- % END: batches, cola de recálculo y caché de backlog
-- =============================================================================

-- Mete en batches (DodoM_porcentaje_end_batch / _batch_union) las uniones soldadas con
-- END requerido que aún no tienen batch: un batch abierto por asunto, END, soldador, WPS y
-- porcentaje de la regla que aplica a la unión (la más específica, como en el programa), que se
-- cierra al llegar a su tamaño de bloque (10 si no se indicó). Etiqueta batch_no_ep provisional
-- B<id_batch> mientras el cliente no da la suya; la primera unión queda como recomendada.
DROP PROCEDURE IF EXISTS asignar_etiquetas_batch $$
CREATE PROCEDURE asignar_etiquetas_batch()
BEGIN
    DECLARE v_fin INT DEFAULT 0;
    DECLARE v_union INT;
    DECLARE v_asunto INT;
    DECLARE v_end INT;
    DECLARE v_sold INT;
    DECLARE v_wps INT;
    DECLARE v_batch INT;
    DECLARE v_tam INT;
    DECLARE v_n INT;
    DECLARE v_pct DECIMAL(18,4);
    DECLARE cur CURSOR FOR
        SELECT u.id_union, i.id_asunto, rq.id_end, p.soldador1, p.wps
          FROM gstpr_wm_end_requeridos rq
          JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL
          JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
          JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL AND p.fecha_soldado IS NOT NULL
         WHERE rq.f_eliminar IS NULL AND IFNULL(rq.n_a, 0) = 0
           AND NOT EXISTS (SELECT 1 FROM DodoM_porcentaje_end_batch_union bu JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch
                            WHERE bu.id_union = u.id_union AND bh.id_end = rq.id_end AND bh.f_eliminar IS NULL)
         GROUP BY u.id_union, i.id_asunto, rq.id_end
         ORDER BY i.id_asunto, rq.id_end, MIN(p.fecha_soldado), u.id_union;
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET v_fin = 1;
    OPEN cur;
    bucle: LOOP
        FETCH cur INTO v_union, v_asunto, v_end, v_sold, v_wps;
        IF v_fin = 1 THEN LEAVE bucle; END IF;
        SET v_batch = NULL;
        SET v_pct = (SELECT r.porcentaje FROM dodom_especificacion_porcentaje_end r
          JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = v_union AND g.f_eliminar IS NULL
         WHERE r.f_eliminar IS NULL AND r.id_asunto = v_asunto AND r.id_end = v_end
           AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)
           AND (r.id_tipo_union IS NULL OR r.id_tipo_union = g.tipo_union OR EXISTS (SELECT 1 FROM gstpr_iso_tipo_union tu_r JOIN gstpr_iso_tipo_union tu_g
                ON tu_g.id_tipo_union = g.tipo_union AND UPPER(TRIM(tu_r.tipo_union)) = UPPER(TRIM(tu_g.tipo_union)) WHERE tu_r.id_tipo_union = r.id_tipo_union))
           AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo) AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)
           AND (r.id_material IS NULL OR r.id_material = g.material)
         ORDER BY (r.id_especificacion = g.cod_especificacion) DESC, r.id_especificacion IS NOT NULL DESC, r.id_tipo_union IS NOT NULL DESC,
                  r.id_ubicacion IS NOT NULL DESC, r.id_diametro IS NOT NULL DESC, r.id_material IS NOT NULL DESC, r.id_especificacion_porc_end
         LIMIT 1);
        SELECT bh.id_batch, IFNULL(bh.tamano_bloque, 10) INTO v_batch, v_tam
          FROM DodoM_porcentaje_end_batch bh
         WHERE bh.id_asunto = v_asunto AND bh.id_end = v_end AND bh.id_soldador <=> v_sold AND bh.id_wps <=> v_wps
           AND bh.porcentaje <=> v_pct AND bh.f_eliminar IS NULL AND bh.f_cierre IS NULL
         ORDER BY bh.id_batch DESC LIMIT 1;
        SET v_fin = 0;
        IF v_batch IS NULL THEN
            INSERT INTO DodoM_porcentaje_end_batch (id_asunto, id_end, id_soldador, id_wps, porcentaje, id_union_ensayo_recomendada, tamano_bloque, uniones_asignadas, f_crear)
            VALUES (v_asunto, v_end, v_sold, v_wps, v_pct, v_union, 10, 0, NOW());
            SET v_batch = LAST_INSERT_ID();
            SET v_tam = 10;
            UPDATE DodoM_porcentaje_end_batch SET batch_no_ep = CONCAT('B', v_batch) WHERE id_batch = v_batch AND batch_no_ep IS NULL;
        END IF;
        SELECT COUNT(*) INTO v_n FROM DodoM_porcentaje_end_batch_union WHERE id_batch = v_batch;
        INSERT INTO DodoM_porcentaje_end_batch_union (id_batch, id_union, posicion_en_batch) VALUES (v_batch, v_union, v_n + 1);
        UPDATE DodoM_porcentaje_end_batch
           SET uniones_asignadas = v_n + 1, f_modif = NOW(), f_cierre = IF(v_n + 1 >= v_tam, NOW(), NULL)
         WHERE id_batch = v_batch;
    END LOOP;
    CLOSE cur;
END $$

DROP PROCEDURE IF EXISTS sp_pe_encolar_recalc $$
CREATE PROCEDURE sp_pe_encolar_recalc(IN p_id_asunto INT, IN p_id_union INT, IN p_origen VARCHAR(50), IN p_detalle VARCHAR(500))
BEGIN
    -- Una sola petición pendiente por asunto/unión/origen.
    IF NOT EXISTS (SELECT 1 FROM DodoM_pe_recalc_cola WHERE id_asunto = p_id_asunto AND id_union <=> p_id_union
                    AND origen <=> p_origen AND procesado = 0) THEN
        INSERT INTO DodoM_pe_recalc_cola (id_asunto, id_union, origen, detalle, procesado, f_crear)
        VALUES (p_id_asunto, p_id_union, p_origen, p_detalle, 0, NOW());
    END IF;
END $$

-- Casa los batches con el número de batch que trae el cliente en las características
-- de sus uniones (batch_no_ep) y actualiza la caché de backlog.
DROP PROCEDURE IF EXISTS sp_pe_casar_batch_ep $$
CREATE PROCEDURE sp_pe_casar_batch_ep(IN p_id_asunto INT, IN p_id_end INT)
BEGIN
    UPDATE DodoM_porcentaje_end_batch bh
      JOIN (SELECT bu.id_batch, MAX(TRIM(g.batch_no_ep)) AS batch_cliente
              FROM DodoM_porcentaje_end_batch_union bu
              JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = bu.id_union AND g.f_eliminar IS NULL
             WHERE IFNULL(TRIM(g.batch_no_ep), '') <> ''
             GROUP BY bu.id_batch) x ON x.id_batch = bh.id_batch
       SET bh.batch_no_ep = x.batch_cliente, bh.f_modif = NOW()
     WHERE bh.id_asunto = p_id_asunto AND bh.f_eliminar IS NULL AND (p_id_end IS NULL OR bh.id_end = p_id_end)
       AND NOT (bh.batch_no_ep <=> x.batch_cliente);
    SELECT ROW_COUNT() AS batches_casados;
    CALL sp_cache_backlog_union_patch_batch(p_id_asunto);
END $$

-- Procesa la cola pendiente del asunto: batches, caché de estado de las uniones y marca
-- las peticiones como procesadas.
DROP PROCEDURE IF EXISTS sp_pe_recalc_procesar $$
CREATE PROCEDURE sp_pe_recalc_procesar(IN p_id_asunto INT)
BEGIN
    DECLARE v_ids TEXT;
    DECLARE v_max BIGINT;
    SELECT MAX(id_recalc_cola) INTO v_max FROM DodoM_pe_recalc_cola WHERE id_asunto = p_id_asunto AND procesado = 0;
    CALL asignar_etiquetas_batch();
    CALL sp_cache_backlog_union_patch_batch(p_id_asunto);
    SELECT GROUP_CONCAT(DISTINCT u.id_union) INTO v_ids
      FROM gstpr_wm_uniones u JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.id_asunto = p_id_asunto
     WHERE u.f_eliminar IS NULL;
    IF v_ids IS NOT NULL THEN
        CALL sp_cache_backlog_union_patch_estado(p_id_asunto, v_ids);
    END IF;
    UPDATE DodoM_pe_recalc_cola SET procesado = 1, f_procesado = NOW()
     WHERE id_asunto = p_id_asunto AND procesado = 0 AND id_recalc_cola <= IFNULL(v_max, 0);
END $$

DROP PROCEDURE IF EXISTS sp_cache_backlog_union_patch_batch $$
CREATE PROCEDURE sp_cache_backlog_union_patch_batch(IN p_id_asunto INT)
BEGIN
    UPDATE DodoM_cache_backlog_union c
      LEFT JOIN (SELECT bu.id_union, bh.id_end, MAX(bh.id_batch) AS id_batch, MAX(bh.batch_no_ep) AS batch_no_ep
                   FROM DodoM_porcentaje_end_batch_union bu
                   JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = p_id_asunto
                  GROUP BY bu.id_union, bh.id_end) b ON b.id_union = c.id_union AND b.id_end = c.id_end
       SET c.id_batch = b.id_batch, c.batch_no_ep = b.batch_no_ep
     WHERE c.id_asunto = p_id_asunto AND NOT (c.id_batch <=> b.id_batch AND c.batch_no_ep <=> b.batch_no_ep);
    SELECT ROW_COUNT() AS filas_actualizadas;
END $$

-- Refresca los indicadores de estado de la caché para las uniones de la lista (csv).
DROP PROCEDURE IF EXISTS sp_cache_backlog_union_patch_estado $$
CREATE PROCEDURE sp_cache_backlog_union_patch_estado(IN p_id_asunto INT, IN p_ids TEXT)
BEGIN
    UPDATE DodoM_cache_backlog_union c
      LEFT JOIN (SELECT px.id_union, MAX(px.fecha_soldado) AS fecha_soldado FROM gstpr_wm_datos_produccion_union px
                  WHERE px.f_eliminar IS NULL AND FIND_IN_SET(px.id_union, p_ids) > 0 GROUP BY px.id_union) p ON p.id_union = c.id_union
      LEFT JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = c.id_end_requerido AND rq.f_eliminar IS NULL
      LEFT JOIN (SELECT ri.id_end_requerido, MAX(ri.id_end_informe IS NOT NULL) AS con_informe,
                        MAX(ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL) AS remesa_sin
                   FROM gstpr_wm_end_requeridos_r_i ri WHERE ri.f_eliminar IS NULL GROUP BY ri.id_end_requerido) r
             ON r.id_end_requerido = c.id_end_requerido
       SET c.fecha_soldado = p.fecha_soldado,
           c.es_producida = IF(p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1, 1, 0),
           c.flg_ensayada = IFNULL(r.con_informe, 0),
           c.flg_remesa_sin = IFNULL(r.remesa_sin, 0),
           c.flg_liberada = IFNULL(rq.liberado, 0),
           c.v_b_ok = rq.v_b_ok, c.n_a = rq.n_a
     WHERE c.id_asunto = p_id_asunto AND FIND_IN_SET(c.id_union, p_ids) > 0;
    SELECT ROW_COUNT() AS filas_actualizadas;
END $$

-- Reconstruye la evolución diaria (producidas / marcadas / ensayadas / en remesa sin
-- informe, en nº y pulgadas) del asunto para Todo ('') / Campo ('C') / Taller ('T').
DROP PROCEDURE IF EXISTS sp_cache_backlog_evo_dia_refresh $$
CREATE PROCEDURE sp_cache_backlog_evo_dia_refresh(IN p_id_asunto INT, IN p_campo_taller VARCHAR(5))
BEGIN
    DECLARE v_ct VARCHAR(5) DEFAULT UPPER(TRIM(IFNULL(p_campo_taller, '')));
    DELETE FROM DodoM_cache_backlog_evo_dia WHERE id_asunto = p_id_asunto AND campo_taller = v_ct;
    INSERT INTO DodoM_cache_backlog_evo_dia (id_asunto, campo_taller, fecha, id_end, cod_end, n_producidas, p_producidas, n_marcadas, p_marcadas,
                                             n_ensayadas, p_ensayadas, n_remesa_sin, p_remesa_sin)
    SELECT p_id_asunto, v_ct, DATE(c.fecha_soldado), c.id_end, MAX(c.cod_end),
           SUM(c.es_producida = 1), SUM(IF(c.es_producida = 1, IFNULL(c.pulgadas, 0), 0)),
           SUM(c.id_end_requerido IS NOT NULL AND IFNULL(c.n_a, 0) = 0), SUM(IF(c.id_end_requerido IS NOT NULL AND IFNULL(c.n_a, 0) = 0, IFNULL(c.pulgadas, 0), 0)),
           SUM(c.flg_ensayada = 1), SUM(IF(c.flg_ensayada = 1, IFNULL(c.pulgadas, 0), 0)),
           SUM(c.flg_remesa_sin = 1), SUM(IF(c.flg_remesa_sin = 1, IFNULL(c.pulgadas, 0), 0))
      FROM DodoM_cache_backlog_union c
     WHERE c.id_asunto = p_id_asunto AND c.fecha_soldado IS NOT NULL
       AND (v_ct = '' OR UPPER(LEFT(IFNULL(c.campo_taller, ''), 1)) = v_ct)
     GROUP BY DATE(c.fecha_soldado), c.id_end;
    DELETE FROM DodoM_cache_backlog_evo_dia_meta WHERE id_asunto = p_id_asunto AND campo_taller = v_ct;
    INSERT INTO DodoM_cache_backlog_evo_dia_meta (id_asunto, campo_taller, n_filas, f_refresco)
    SELECT p_id_asunto, v_ct, COUNT(*), NOW() FROM DodoM_cache_backlog_evo_dia WHERE id_asunto = p_id_asunto AND campo_taller = v_ct;
END $$

-- =============================================================================
-- CONTROL DE MATERIALES: reconsolida la necesidad y lo servido del asunto desde su
-- última importación (DodoM_cm_import / _linea) en DodoM_cm_necesidad / _disponibilidad.
-- =============================================================================
DROP PROCEDURE IF EXISTS sp_cm_reconsolidar $$
CREATE PROCEDURE sp_cm_reconsolidar(IN p_id_asunto INT)
BEGIN
    DECLARE v_import INT;
    SELECT id_import INTO v_import FROM DodoM_cm_import
     WHERE id_asunto = p_id_asunto AND f_eliminar IS NULL ORDER BY IFNULL(f_generacion, f_crear) DESC, id_import DESC LIMIT 1;
    UPDATE DodoM_cm_necesidad SET f_eliminar = NOW() WHERE id_asunto = p_id_asunto AND f_eliminar IS NULL;
    UPDATE DodoM_cm_disponibilidad SET f_eliminar = NOW() WHERE id_asunto = p_id_asunto AND f_eliminar IS NULL;
    -- Las entregas identificadas solo por tag toman el destino asignado (DodoM_cm_asignacion)
    -- y salen de las excepciones; si se quita la asignación vuelven a ellas.
    UPDATE DodoM_cm_import_linea l JOIN DodoM_cm_import im ON im.id_import = l.id_import AND im.id_asunto = p_id_asunto
      LEFT JOIN DodoM_cm_asignacion a ON a.id_asunto = p_id_asunto AND a.tag = l.tag
       SET l.resolucion = IF(a.id_isometrico IS NULL, 'sin_isometrico', 'asignado')
     WHERE l.resolucion IN ('sin_isometrico', 'asignado') AND l.id_import = v_import;
    IF v_import IS NOT NULL THEN
        DROP TEMPORARY TABLE IF EXISTS tmp_cm_lineas;
        CREATE TEMPORARY TABLE tmp_cm_lineas AS
        SELECT IFNULL(a.id_isometrico, i.id_isometrico) AS id_isometrico, IFNULL(a.id_spool, IFNULL(t.id_tramo, 0)) AS id_spool,
               l.id_material, MAX(l.clase) AS clase, MAX(l.unidad) AS unidad,
               SUM(IFNULL(l.cant_necesaria, 0)) AS necesaria, SUM(IFNULL(l.cant_servida, 0)) AS servida
          FROM DodoM_cm_import_linea l
          LEFT JOIN DodoM_cm_asignacion a ON a.id_asunto = p_id_asunto AND a.tag = l.tag AND l.resolucion = 'asignado'
          LEFT JOIN gstpr_wm_isometricos i ON a.id_isometrico IS NULL AND i.id_asunto = p_id_asunto AND i.f_eliminar IS NULL AND TRIM(i.cod_isometrico) = TRIM(l.cod_isometrico)
          LEFT JOIN gstpr_wm_tramos t ON t.id_isometrico = i.id_isometrico AND t.f_eliminar IS NULL AND TRIM(t.cod_tramo) = TRIM(l.cod_spool)
         WHERE l.id_import = v_import AND l.id_material IS NOT NULL AND IFNULL(a.id_isometrico, i.id_isometrico) IS NOT NULL
         GROUP BY 1, 2, l.id_material;
        INSERT INTO DodoM_cm_necesidad (id_asunto, id_isometrico, id_spool, id_material, clase, unidad, cantidad, f_crear)
        SELECT p_id_asunto, id_isometrico, id_spool, id_material, clase, unidad, necesaria, NOW() FROM tmp_cm_lineas WHERE necesaria > 0;
        INSERT INTO DodoM_cm_disponibilidad (id_asunto, id_isometrico, id_spool, id_material, clase, unidad, cantidad)
        SELECT p_id_asunto, id_isometrico, id_spool, id_material, clase, unidad, servida FROM tmp_cm_lineas WHERE servida > 0;
        DROP TEMPORARY TABLE tmp_cm_lineas;
    END IF;
    SELECT v_import AS id_import, (SELECT COUNT(*) FROM DodoM_cm_necesidad WHERE id_asunto = p_id_asunto AND f_eliminar IS NULL) AS filas_necesidad;
END $$

DELIMITER ;
