-- JalnoVio: esquema de la base de datos intranet (MariaDB 10.11).
-- Tablas que lee y escribe el programa, con las columnas que usa su SQL.
-- Las tablas que el programa crea en tiempo de ejecucion (CREATE TABLE IF NOT EXISTS, temporales, DodoM_import_<asunto>_wdump_*) quedan fuera.

CREATE DATABASE IF NOT EXISTS intranet DEFAULT CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci;
USE intranet;
SET NAMES utf8mb4;

CREATE TABLE IF NOT EXISTS `asuntos` (
  `id_asunto` INT NOT NULL AUTO_INCREMENT,
  `asunto` VARCHAR(255) NULL,
  `id_ot` INT NULL,
  `cod_oferta` VARCHAR(255) NULL,
  `estado_asunto_libro` VARCHAR(255) NULL,
  `cod` VARCHAR(255) NULL,
  `id_delegacion_libro_asuntos` INT NULL,
  PRIMARY KEY (`id_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `auth_dominios` (
  `id_dominio` INT NOT NULL AUTO_INCREMENT,
  `dominio_norm` VARCHAR(255) NULL,
  `origen_usuario` VARCHAR(255) NULL,
  `id_proveedor` INT NULL,
  `activo` TINYINT(1) NULL,
  PRIMARY KEY (`id_dominio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `auth_externos_autorizados` (
  `id_aut_externo` INT NOT NULL AUTO_INCREMENT,
  `cod_empleado` VARCHAR(64) NULL,
  `tenant_id` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL,
  `id_proveedor` INT NULL,
  `email_externo` VARCHAR(255) NULL,
  `email_externo_norm` VARCHAR(255) AS (LOWER(TRIM(`email_externo`))) STORED,
  `f_modificar` DATETIME NULL,
  `observaciones` TEXT NULL,
  PRIMARY KEY (`id_aut_externo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `auth_proveedores` (
  `id_proveedor` INT NOT NULL AUTO_INCREMENT,
  `nombre` VARCHAR(255) NULL,
  `tipo` VARCHAR(255) NULL,
  `timeout_segundos` INT NULL,
  `ldap_host` VARCHAR(255) NULL,
  `ldap_port` INT NULL,
  `ldap_ssl` TINYINT(1) NULL,
  `oidc_authority` VARCHAR(255) NULL,
  `oidc_client_id` VARCHAR(255) NULL,
  `oidc_tenant_id` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL,
  PRIMARY KEY (`id_proveedor`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `categoria` (
  `puesto` VARCHAR(255) NULL,
  `cod_empleado` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `centros_cotizacion` (
  `id_centro_cotizacion` INT NOT NULL AUTO_INCREMENT,
  `centro_cotizacion` VARCHAR(255) NULL,
  `cod_empresa` VARCHAR(255) NULL,
  `id_cuenta_cotizacion` INT NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `id_delegacion` INT NULL,
  PRIMARY KEY (`id_centro_cotizacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `centros_trabajo` (
  `id_centro_trabajo` INT NOT NULL AUTO_INCREMENT,
  `cod_empresa` VARCHAR(255) NULL,
  `centro_trabajo` VARCHAR(255) NULL,
  PRIMARY KEY (`id_centro_trabajo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `clientes` (
  `id_cliente` INT NOT NULL AUTO_INCREMENT,
  `cliente` VARCHAR(255) NULL,
  PRIMARY KEY (`id_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `contratos_centros_trabajo` (
  `id_historico_contrato` INT NULL,
  `f_inicio` DATETIME NULL,
  `f_fin` DATETIME NULL,
  `id_centro_trabajo` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_listados` (
  `id_listado` INT NOT NULL AUTO_INCREMENT,
  `id_proceso_seleccion` INT NULL,
  `cod_empleado` INT NULL,
  `inicio` DATETIME NULL,
  `fin` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_listado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_categorias_jr` (
  `cod_empleado` VARCHAR(64) NULL,
  `f_eliminar` DATETIME NULL,
  `id_delegacion` INT NULL,
  `id_puesto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_log` (
  `descripcion` TEXT NULL,
  `ex` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_permisos` (
  `id_permiso` INT NOT NULL AUTO_INCREMENT,
  `cod_permiso` VARCHAR(255) NULL,
  PRIMARY KEY (`id_permiso`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_permisos_empleado` (
  `id_permiso` INT NULL,
  `f_eliminar` DATETIME NULL,
  `acceso` VARCHAR(255) NULL,
  `cod_empleado` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cptcn_proceso_seleccion` (
  `id_proceso_seleccion` INT NOT NULL AUTO_INCREMENT,
  `cod_proceso_seleccion` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `visible` TINYINT(1) NULL,
  `id` INT NULL,
  PRIMARY KEY (`id_proceso_seleccion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `cuentas_cotizacion` (
  `id_cuenta_cotizacion` INT NOT NULL AUTO_INCREMENT,
  `id_delegacion` INT NULL,
  PRIMARY KEY (`id_cuenta_cotizacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `delegaciones` (
  `id_delegacion` INT NOT NULL AUTO_INCREMENT,
  `delegacion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_delegacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `desglose_picaje` (
  `id_historico_picaje` INT NULL,
  `id_tipo_hora` INT NULL,
  `horas` DECIMAL(18,4) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_bridas_config` (
  `modo_clave_par_apriete` VARCHAR(255) NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_pe_end_aplica` (
  `id_end_aplica` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `orden` INT NULL,
  `etiqueta` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL,
  `cond_ut_rx` VARCHAR(255) NULL,
  `cond_tt` VARCHAR(255) NULL,
  `cond_tipo_pieza` VARCHAR(255) NULL,
  `cond_rad_union` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  PRIMARY KEY (`id_end_aplica`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_pe_end_complemento` (
  `id_end_complemento` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `orden` INT NULL,
  `etiqueta` VARCHAR(255) NULL,
  `disparador_end` VARCHAR(255) NULL,
  `cod_end_complemento` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL,
  `cond_tt` VARCHAR(255) NULL,
  `cond_tipo_pieza` VARCHAR(255) NULL,
  `modo_pct` DECIMAL(18,4) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_end_complemento`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_pe_remesa_cnd_cfg` (
  `correlativo_min` VARCHAR(255) NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_pe_ut_rx_regla` (
  `id_ut_rx_regla` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `orden` INT NULL,
  `etiqueta` VARCHAR(255) NULL,
  `resultado` TEXT NULL,
  `activo` TINYINT(1) NULL,
  `es_pipe_pipe` TINYINT(1) NULL,
  `tipo_pieza_union` VARCHAR(255) NULL,
  `requiere_tt` TINYINT(1) NULL,
  `cod_end_accesorio` VARCHAR(255) NULL,
  `modo_pct_accesorio` VARCHAR(255) NULL,
  `id_material` INT NULL,
  `cod_tipo_union` VARCHAR(255) NULL,
  `diametro_max_pulgadas` DECIMAL(18,4) NULL,
  `diametro_min_pulgadas` DECIMAL(18,4) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_ut_rx_regla`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_pe_zona_tecnico` (
  `id_zona_tecnico` INT NOT NULL AUTO_INCREMENT,
  `id_contrato_unidad` INT NULL,
  `id_asunto` INT NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `nombre_tecnico` VARCHAR(255) NULL,
  `f_inicio` DATETIME NULL,
  `f_fin` DATETIME NULL,
  `id_laboratorio` INT NULL,
  `id_ventana_end` INT NULL,
  `activo` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  PRIMARY KEY (`id_zona_tecnico`),
  UNIQUE KEY `uk_id_asunto_id_contrato_unidad` (`id_asunto`, `id_contrato_unidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_porcentaje_end_config` (
  `id_asunto` INT NULL,
  `ambito` VARCHAR(255) NULL,
  `modo_batch` VARCHAR(255) NULL,
  `recalc_pendiente` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  `ambito_campo_taller` VARCHAR(255) NULL,
  `origen_batch` VARCHAR(255) NULL,
  `tabla_staging_csv` VARCHAR(255) NULL,
  `tabla_staging_ids` VARCHAR(255) NULL,
  `f_ultimo_recalc` DATETIME NULL,
  UNIQUE KEY `uk_id_asunto` (`id_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_asunto_porcentaje_end_criterio` (
  `id_criterio` INT NOT NULL,
  `activo` TINYINT(1) NULL,
  `orden` INT NULL,
  `id_asunto` INT NOT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  PRIMARY KEY (`id_asunto`, `id_criterio`),
  UNIQUE KEY `uk_id_asunto_id_criterio` (`id_asunto`, `id_criterio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cache_backlog_evo_dia` (
  `n_marcadas` INT NULL,
  `n_ensayadas` INT NULL,
  `id_asunto` INT NULL,
  `campo_taller` VARCHAR(255) NULL,
  `fecha` DATE NULL,
  `n_producidas` INT NULL,
  `n_remesa_sin` INT NULL,
  `p_producidas` DECIMAL(18,4) NULL,
  `p_marcadas` DECIMAL(18,4) NULL,
  `p_ensayadas` DECIMAL(18,4) NULL,
  `p_remesa_sin` DECIMAL(18,4) NULL,
  `id_end` INT NULL,
  `cod_end` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cache_backlog_evo_dia_meta` (
  `n_filas` INT NULL,
  `id_asunto` INT NULL,
  `campo_taller` VARCHAR(255) NULL,
  `f_refresco` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cache_backlog_regla_sin_rq` (
  `id_end` INT NULL,
  `id_asunto` INT NULL,
  `id_union` INT NULL,
  `origen` VARCHAR(255) NULL,
  `id_batch` INT NULL,
  `batch_no_ep` VARCHAR(255) NULL,
  `es_portadora` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cache_backlog_union` (
  `id_union_ensayo` INT NOT NULL AUTO_INCREMENT,
  `tecnica_rx` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `cod_soldador` VARCHAR(255) NULL,
  `nombre_soldador` VARCHAR(255) NULL,
  `tipo_union` VARCHAR(255) NULL,
  `cod_especificacion` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `porcentaje_end` DECIMAL(18,4) NULL,
  `flg_ensayada` VARCHAR(255) NULL,
  `id_tipo_union` INT NULL,
  `id_asunto` INT NULL,
  `pulgadas` DECIMAL(18,4) NULL,
  `id_end` INT NULL,
  `es_producida` TINYINT(1) NULL,
  `id_end_requerido` INT NULL,
  `flg_remesa_sin` VARCHAR(255) NULL,
  `requeridas` VARCHAR(255) NULL,
  `flg_liberada` VARCHAR(255) NULL,
  `n_liberadas` INT NULL,
  `total_uniones` INT NULL,
  `dimension` VARCHAR(255) NULL,
  `id_contrato_unidad` INT NULL,
  `cod_area` VARCHAR(255) NULL,
  `cod` VARCHAR(255) NULL,
  `id_circuito` INT NULL,
  `id_isometrico` INT NULL,
  `id_material` INT NULL,
  `id_diametro` INT NULL,
  `id_schedule` INT NULL,
  `id_especificacion` INT NULL,
  `campo_taller` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_tramo` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `material` VARCHAR(255) NULL,
  `cod_ubicacion` VARCHAR(255) NULL,
  `schedule` VARCHAR(255) NULL,
  `fecha_soldado` DATETIME NULL,
  `batch_no_ep` VARCHAR(255) NULL,
  `id_batch` INT NULL,
  `id_end_remesa` INT NULL,
  `id_union_ensayo_recomendada` INT NULL,
  `batch_ensayo_realizado` VARCHAR(255) NULL,
  `id_grupo` INT NULL,
  `flg_cupo_req` VARCHAR(255) NULL,
  `v_b_ok` DATETIME NULL,
  `n_a` DATETIME NULL,
  PRIMARY KEY (`id_union_ensayo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cache_backlog_union_meta` (
  `n_filas` INT NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_campos` (
  `cod_campo` VARCHAR(255) NULL,
  `is_campo` TINYINT(1) NULL,
  `is_casar_tabla_hashtable` TINYINT(1) NULL,
  `id_element` INT NULL,
  `is_button` TINYINT(1) NULL,
  `id_cliente` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_categoria_cliente_asunto` (
  `id_categoria_cliente_asunto` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `id_asunto` INT NULL,
  `id_categoria_cliente` INT NULL,
  `id_cliente` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_categoria_cliente_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_a_origen` (
  `id_certificacion` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_contrato_cliente` INT NULL,
  `numero` INT NULL,
  `cert` VARCHAR(255) NULL,
  `avance` DECIMAL(18,4) NULL,
  `id_preciario` INT NULL,
  `id_ot` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_certificacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_datos` (
  `id_cert_datos` INT NOT NULL AUTO_INCREMENT,
  `id_certificacion` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cod_cliente` VARCHAR(255) NULL,
  `f_certificacion` DATETIME NULL,
  `periodo` VARCHAR(255) NULL,
  `f_cierre` DATETIME NULL,
  `observaciones` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_cert_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_estados` (
  `id_cert_estado` INT NOT NULL AUTO_INCREMENT,
  `id_cert_revision` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_cert_tipo_estado` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_cert_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_lineas` (
  `id_cert_linea` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_cert_revision` INT NULL,
  `id_ot` INT NULL,
  `id_preciario` INT NULL,
  `cantidad` INT NULL,
  `cantidad_m` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_contrato_unidad` INT NULL,
  `porcentaje` DECIMAL(18,4) NULL,
  `porcentaje_m` DECIMAL(18,4) NULL,
  PRIMARY KEY (`id_cert_linea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_revisiones` (
  `id_cert_revision` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_certificacion` INT NULL,
  `numero` INT NULL,
  `f_rev` DATETIME NULL,
  `editable` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_cert_tipo_estado` INT NULL,
  `observaciones` TEXT NULL,
  PRIMARY KEY (`id_cert_revision`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_certificacion_tipos_estados` (
  `id_cert_tipo_estado` INT NOT NULL AUTO_INCREMENT,
  `cod_cert_tipo_estado` VARCHAR(255) NULL,
  PRIMARY KEY (`id_cert_tipo_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_chkl_check_list_bridas` (
  `id_check_list_bridas` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `cod_check_list_bridas` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_chkl` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_check_list_bridas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuito_accion` (
  `id_asunto` INT NULL,
  `id_circuito` INT NULL,
  `cod_circuito` VARCHAR(255) NULL,
  `tipo_accion` VARCHAR(255) NULL,
  `familia` VARCHAR(255) NULL,
  `tabla_afectada` VARCHAR(255) NULL,
  `detalle` TEXT NULL,
  `ids_afectados` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_categoria` (
  `id_circ_categoria` INT NOT NULL AUTO_INCREMENT,
  `categoria` VARCHAR(255) NULL,
  PRIMARY KEY (`id_circ_categoria`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_ciegas` (
  `id_circ_ciega` INT NOT NULL AUTO_INCREMENT,
  `num_ciega` VARCHAR(50) NULL,
  `plano_linea` VARCHAR(255) NULL,
  `medida` VARCHAR(255) NULL,
  `rating` VARCHAR(255) NULL,
  `espesor_requerido` VARCHAR(50) NULL,
  `espesor_real` VARCHAR(50) NULL,
  `junta` VARCHAR(255) NULL,
  `f_insertada` DATETIME NULL,
  `f_retirada` DATETIME NULL,
  `observaciones` TEXT NULL,
  `e_insertada` VARCHAR(255) NULL,
  `e_retirada` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_circuito` INT NULL,
  `titularidad` VARCHAR(255) NULL,
  `empresa_rearme` VARCHAR(255) NULL,
  `f_rearmado` DATETIME NULL,
  `e_rearmado` VARCHAR(255) NULL,
  `id_circ_fechas_datos` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_isometrico` INT NULL,
  PRIMARY KEY (`id_circ_ciega`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_datos_pruebas` (
  `id_circ_datos_prueba` INT NOT NULL AUTO_INCREMENT,
  `f_crear` DATETIME NULL,
  `id_circuito` INT NULL,
  `id_prueba` INT NULL,
  `id_tipo_fluido_prueba_circuito` INT NULL,
  `presion_prueba` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_circ_categoria` INT NULL,
  `responsable_produccion` VARCHAR(255) NULL,
  `responsable_calidad` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_datos_prueba`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_ddcc` (
  `id_circ_ddcc` INT NOT NULL AUTO_INCREMENT,
  `cod_circ_ddcc` VARCHAR(255) NULL,
  `id_circuito` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_ddcc`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_ddcc_datos` (
  `id_ddcc_datos` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `id_circ_ddcc` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_ddcc_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_dossier_emision` (
  `id_circ_dossier_emision` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(255) NULL,
  `cod_emision` VARCHAR(255) NULL,
  `rev_circuito` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `n_secciones` INT NULL,
  `ruta_pdf` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_circuito` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_dossier_emision`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_dossier_generado` (
  `id_circ_dosier` INT NOT NULL AUTO_INCREMENT,
  `f_crear` DATETIME NULL,
  `id_circuito` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cod_circ_dosier` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_dosier`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_entrega_cliente` (
  `f_crear` DATETIME NULL,
  `id_circuito` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_eliminar` DATETIME NULL,
  `notas` TEXT NULL,
  `avance_pintura` DECIMAL(10,2) NULL,
  `avance_traceado` DECIMAL(10,2) NULL,
  `avance_aislamiento` DECIMAL(10,2) NULL,
  `aislamiento` VARCHAR(10) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_estado` (
  `id_circ_estado` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `cod_circ_estado` VARCHAR(255) NULL,
  PRIMARY KEY (`id_circ_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_faltas` (
  `id_circ_faltas` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `hoja` VARCHAR(255) NULL,
  `tipo_falta` VARCHAR(255) NULL,
  `origen` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `descripcion_en` TEXT NULL,
  `comentarios` TEXT NULL,
  `documento` VARCHAR(255) NULL,
  `id_falta_predeterminada` INT NULL,
  `f_falta` DATETIME NULL,
  `f_prevista` DATETIME NULL,
  `f_cierre` DATETIME NULL,
  `ok_calidad` DATETIME NULL,
  `id_circuito` INT NULL,
  `id_isometrico` INT NULL,
  `id_unidad` INT NULL,
  `id_disciplica_faltas` INT NULL,
  `abierta_por` VARCHAR(255) NULL,
  `resp_cierre` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_faltas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_faltas_disciplina` (
  `id_disciplica_faltas` INT NOT NULL AUTO_INCREMENT,
  `cod_cliente` VARCHAR(255) NULL,
  `num_orden_cliente` INT NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_disciplica_faltas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_faltas_predeterminadas` (
  `id_falta_predeterminada` INT NOT NULL AUTO_INCREMENT,
  `tipo_falta` VARCHAR(255) NULL,
  `origen` VARCHAR(255) NULL,
  `id_disciplica_faltas` INT NULL,
  `descripcion` TEXT NULL,
  `descripcion_en` TEXT NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `activo` TINYINT(1) NULL,
  PRIMARY KEY (`id_falta_predeterminada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_faltas_unidad` (
  `cod_unidad` VARCHAR(255) NULL,
  `id_unidad` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_fechas` (
  `id_circ_fechas` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `cod_circ_fechas` VARCHAR(255) NULL,
  `familia` VARCHAR(255) NULL,
  `orden_familia` INT NULL,
  `etiqueta` VARCHAR(255) NULL,
  `orden_tabla` INT NULL,
  PRIMARY KEY (`id_circ_fechas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_fechas_datos` (
  `id_circ_fechas_datos` INT NOT NULL AUTO_INCREMENT,
  `f_etapa` DATETIME NULL,
  `id_circuito` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `id_circ_fechas` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_circ_fechas_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_manometros` (
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_circ_datos_prueba` INT NULL,
  `idProducto` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_revisiones` (
  `f_crear` DATETIME NULL,
  `id_circuito` INT NULL,
  `ordinal` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `motivo` VARCHAR(255) NULL,
  `id_circ_revision` INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id_circ_revision`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_sistemas` (
  `id_circ_sistema` INT NOT NULL AUTO_INCREMENT,
  `cod_circ_sistema` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_circ_sistema`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_subsistemas` (
  `id_circ_subsistema` INT NOT NULL AUTO_INCREMENT,
  `cod_circ_subsistema` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_circ_sistema` INT NULL,
  PRIMARY KEY (`id_circ_subsistema`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_circuitos_tipo_fluido_prueba_circuito` (
  `id_tipo_fluido_prueba_circuito` INT NOT NULL AUTO_INCREMENT,
  `cod_tipo_fluido_prueba_circuito` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_fluido_prueba_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cliente_spools_envio_det` (
  `id_envio_det_spool` INT NOT NULL AUTO_INCREMENT,
  `motivo_no_devuelto` VARCHAR(255) NULL,
  `e_mod` VARCHAR(64) NULL,
  `id_envio_lote_spool` BIGINT NULL,
  `id_tramo` INT NULL,
  `iso_number` VARCHAR(255) NULL,
  `spool_no` VARCHAR(255) NULL,
  `motivo_inclusion` VARCHAR(100) NULL,
  `en_plantilla` TINYINT NULL,
  `estado_reconciliacion` VARCHAR(50) NULL,
  `motivo_sistema` VARCHAR(500) NULL,
  `fecha_erected` DATE NULL,
  `fecha_welded_bolt` DATE NULL,
  `fecha_supported` DATE NULL,
  `fecha_to_site` DATE NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `f_mod` DATETIME NULL,
  PRIMARY KEY (`id_envio_det_spool`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cliente_spools_envio_lote` (
  `id_envio_lote_spool` BIGINT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `fecha_referencia` DATE NULL,
  `nombre_fichero` VARCHAR(255) NULL,
  `ruta_fichero` VARCHAR(500) NULL,
  `estado_lote` VARCHAR(20) NULL,
  `total_spools` INT NULL,
  `nombre_plantilla` VARCHAR(255) NULL,
  `ruta_plantilla` VARCHAR(500) NULL,
  `nombre_relleno` VARCHAR(255) NULL,
  `ruta_relleno` VARCHAR(500) NULL,
  `total_plantilla` INT NULL,
  `total_no_devueltos` INT NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `f_mod` DATETIME NULL,
  `e_mod` VARCHAR(50) NULL,
  PRIMARY KEY (`id_envio_lote_spool`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cliente_uniones_control` (
  `estado_control` VARCHAR(50) NULL,
  `motivo_pendiente` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_asunto` INT NULL,
  `observacion_pendiente` VARCHAR(255) NULL,
  `cliente_motivo_rechazo` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `f_mod` DATETIME NULL,
  `e_mod` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cliente_uniones_envio_det` (
  `id_envio_det` BIGINT NOT NULL AUTO_INCREMENT,
  `accion_envio` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_envio_lote` INT NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  PRIMARY KEY (`id_envio_det`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cliente_uniones_envio_lote` (
  `id_envio_lote` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `nombre_fichero` VARCHAR(255) NULL,
  `estado_lote` VARCHAR(30) NULL,
  `total_uniones_fichero` INT NULL,
  `dwir_no` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `hora` VARCHAR(255) NULL,
  `tipo_envio` VARCHAR(30) NULL,
  `fecha_produccion` DATE NULL,
  `ruta_fichero` VARCHAR(500) NULL,
  PRIMARY KEY (`id_envio_lote`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_asignacion` (
  `id_asunto` INT NULL,
  `tag` VARCHAR(191) NULL,
  `id_isometrico` INT NULL,
  `id_spool` INT NULL,
  `motivo` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `f_modificar` DATETIME NULL,
  `e_modificar` VARCHAR(64) NULL,
  UNIQUE KEY `uk_id_asunto_tag` (`id_asunto`, `tag`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_cierre` (
  `id_cierre` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `id_asunto` INT NULL,
  `id_isometrico` INT NULL,
  `id_spool` INT NULL,
  `id_material` INT NULL,
  `motivo` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  UNIQUE KEY `uk_id_asunto_id_isometrico_id_spool_id_material` (`id_asunto`, `id_isometrico`, `id_spool`, `id_material`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_disponibilidad` (
  `id_asunto` INT NULL,
  `id_isometrico` INT NULL,
  `id_spool` INT NULL,
  `id_material` INT NULL,
  `f_eliminar` DATETIME NULL,
  `clase` VARCHAR(255) NULL,
  `unidad` VARCHAR(20) NULL,
  `cantidad` DECIMAL(18,4) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_import` (
  `id_import` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `fichero` VARCHAR(255) NULL,
  `tipo_documento` VARCHAR(255) NULL,
  `informe_rev` VARCHAR(255) NULL,
  `f_generacion` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `filas_fichero` VARCHAR(255) NULL,
  `filas_ambito` VARCHAR(255) NULL,
  `filas_ok` VARCHAR(255) NULL,
  `filas_excepcion` VARCHAR(255) NULL,
  `observaciones` TEXT NULL,
  PRIMARY KEY (`id_import`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_import_linea` (
  `id_import_linea` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `id_import` INT NULL,
  `documento` VARCHAR(255) NULL,
  `short_desc` VARCHAR(255) NULL,
  `cod_material` VARCHAR(255) NULL,
  `cant_servida` DECIMAL(18,4) NULL,
  `resolucion` VARCHAR(255) NULL,
  `tag` VARCHAR(191) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_spool` VARCHAR(255) NULL,
  `id_material` INT NULL,
  `clase` VARCHAR(50) NULL,
  `unidad` VARCHAR(20) NULL,
  `cant_necesaria` DECIMAL(18,4) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_necesidad` (
  `id_necesidad` INT NOT NULL AUTO_INCREMENT,
  `id_spool` INT NULL,
  `id_asunto` INT NULL,
  `id_isometrico` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_material` INT NULL,
  `clase` VARCHAR(255) NULL,
  `unidad` VARCHAR(20) NULL,
  `cantidad` DECIMAL(18,4) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_necesidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_combinaciones_wps_hash` (
  `id_combinacion_wps_hash` INT NOT NULL AUTO_INCREMENT,
  `id_especificacion` INT NULL,
  `id_tipo_union` INT NULL,
  `id_wps` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_tipo_conexion_union` INT NULL,
  `id_materiales` INT NULL,
  `proceso_soldadura` VARCHAR(255) NULL,
  `comentario` VARCHAR(500) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `e_eliminar` VARCHAR(50) NULL,
  PRIMARY KEY (`id_combinacion_wps_hash`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_contrato_cliente` (
  `id_contrato_cliente` INT NOT NULL AUTO_INCREMENT,
  `id_cliente` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_asunto` INT NULL,
  `cod_contrato` VARCHAR(255) NULL,
  `responsable_faltas_cliente` VARCHAR(255) NULL,
  `tipo_vista_certificacion` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `imprimir` VARCHAR(255) NULL,
  `id_proceso_seleccion` INT NULL,
  `grupo_control_presencia` INT NULL,
  `id_grupo_tu` INT NULL,
  `f_inicio_plus` DATETIME NULL,
  `f_fin_plus` DATETIME NULL,
  `nombre_abreviado` VARCHAR(255) NULL,
  `dwir_prefijo` VARCHAR(255) NULL,
  `tipo_vista_produccion` INT NULL,
  `tipo_vista_ot` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_contrato_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_campos_tabla` (
  `campo` VARCHAR(255) NULL,
  `is_unico` INT NULL,
  `tabla` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `orden` INT NULL,
  `is_codigo_material` TINYINT(1) NULL,
  `is_cod_isometrico` TINYINT(1) NULL,
  `is_revision_isometrico` TINYINT(1) NULL,
  `is_cantidad` TINYINT(1) NULL,
  `is_unidad` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_L_MAT_gestion` (
  `id_lmat_gestion` INT NOT NULL AUTO_INCREMENT,
  `id_isometrico` INT NULL,
  `id_material` INT NULL,
  `id_lista_material` INT NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `OK` VARCHAR(255) NULL,
  `cantidad` INT NULL,
  `id_mto_gestion` INT NULL,
  `id_revision` INT NULL,
  `is_completo` TINYINT(1) NULL,
  `is_modificado` TINYINT(1) NULL,
  `is_nueva_incorporacion` TINYINT(1) NULL,
  `is_original` TINYINT(1) NULL,
  `unidad` VARCHAR(255) NULL,
  PRIMARY KEY (`id_lmat_gestion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_L_MAT_gestion_movimientos` (
  `id_lmat_gestion` INT NULL,
  `id_mto_gestion` INT NULL,
  `id_referencia` INT NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `id_revision` INT NULL,
  `cantidad` DECIMAL(18,4) NULL,
  `is_original` TINYINT(1) NULL,
  `is_nueva_incorporacion` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_L_MAT_original_cliente` (
  `id_hash_file` INT NULL,
  `is_gestionado` TINYINT(1) NULL,
  `id_referencia` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `is_unico` TINYINT(1) NULL,
  `titulo_columna` VARCHAR(255) NULL,
  `valor` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_MTO_gestion` (
  `id_mto_gestion` INT NOT NULL AUTO_INCREMENT,
  `id_isometrico` INT NULL,
  `id_material` INT NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `cantidad` INT NULL,
  `unidad` VARCHAR(255) NULL,
  `is_modificado` TINYINT(1) NULL,
  `is_completo` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `OK` VARCHAR(255) NULL,
  `id_revision` INT NULL,
  `is_nueva_incorporacion` TINYINT(1) NULL,
  `is_original` TINYINT(1) NULL,
  PRIMARY KEY (`id_mto_gestion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_MTO_gestion_movimientos` (
  `id_mto_gestion` INT NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `id_revision` INT NULL,
  `cantidad` INT NULL,
  `is_original` TINYINT(1) NULL,
  `is_nueva_incorporacion` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_referencia` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_control_materiales_MTO_original_cliente` (
  `id_hash_file` INT NULL,
  `is_gestionado` TINYINT(1) NULL,
  `id_referencia` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `hash_iso_material` VARCHAR(255) NULL,
  `is_unico` TINYINT(1) NULL,
  `titulo_columna` VARCHAR(255) NULL,
  `valor` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_dato` (
  `cod_dato` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `activo` TINYINT(1) NULL,
  `tipo` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_dosier_indice` (
  `id_dosier_indice` INT NOT NULL AUTO_INCREMENT,
  `cod_dosier` VARCHAR(255) NULL,
  `nombre` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `id_cliente` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_dosier_indice`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_dosier_seccion` (
  `id_dosier_seccion` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `cod_seccion` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_dosier_indice` INT NULL,
  `orden` INT NULL,
  `titulo_indice` VARCHAR(255) NULL,
  `origen` VARCHAR(255) NULL,
  `cod_formato` VARCHAR(255) NULL,
  `cod_generador` VARCHAR(255) NULL,
  `cod_plantilla` VARCHAR(255) NULL,
  `id_tipo_fichero` INT NULL,
  `standalone` VARCHAR(255) NULL,
  `obligatorio` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_dosier_seccion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_formato` (
  `id_doc_formato` INT NOT NULL AUTO_INCREMENT,
  `cod_formato` VARCHAR(255) NULL,
  `nombre` VARCHAR(255) NULL,
  `titulo` VARCHAR(255) NULL,
  `subtitulo` VARCHAR(255) NULL,
  `hoja` VARCHAR(255) NULL,
  `orientacion` VARCHAR(255) NULL,
  `papel` VARCHAR(255) NULL,
  `ajustar_ancho` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_doc_formato`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_formato_columna` (
  `campo` VARCHAR(255) NULL,
  `grupo` VARCHAR(255) NULL,
  `rotulo` VARCHAR(255) NULL,
  `unidad` VARCHAR(255) NULL,
  `ancho` VARCHAR(255) NULL,
  `alineacion` VARCHAR(255) NULL,
  `decimales` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_doc_formato` INT NULL,
  `orden` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_plantilla_celda` (
  `id_doc_plantilla_celda` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_doc_plantilla` INT NULL,
  `orden` INT NULL,
  `hoja` VARCHAR(255) NULL,
  `celda` VARCHAR(255) NULL,
  `cod_dato` VARCHAR(255) NULL,
  `valor_fijo` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_doc_plantilla_celda`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_plantilla_columna` (
  `id_doc_plantilla_columna` INT NOT NULL AUTO_INCREMENT,
  `orden` INT NULL,
  `columna` VARCHAR(255) NULL,
  `cod_dato` VARCHAR(255) NULL,
  `valor_fijo` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_doc_plantilla` INT NULL,
  PRIMARY KEY (`id_doc_plantilla_columna`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_plantilla_xlsx` (
  `id_doc_plantilla` INT NOT NULL AUTO_INCREMENT,
  `cod_plantilla` VARCHAR(255) NULL,
  `nombre` VARCHAR(255) NULL,
  `ruta_relativa` VARCHAR(255) NULL,
  `id_upload` INT NULL,
  `hoja_pdf` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `id_cliente` INT NULL,
  `hoja_datos` VARCHAR(255) NULL,
  `fila_datos_inicio` VARCHAR(255) NULL,
  `fila_datos_fin` VARCHAR(255) NULL,
  `modo_desborde` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_doc_plantilla`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_doc_seccion_pagina` (
  `id_doc_seccion_pagina` INT NOT NULL AUTO_INCREMENT,
  `formato_pagina` VARCHAR(255) NULL,
  `orientacion` VARCHAR(255) NULL,
  `id_dosier_seccion` INT NULL,
  `f_eliminar` DATETIME NULL,
  `mostrar_encabezado` VARCHAR(255) NULL,
  `texto_encabezado` TEXT NULL,
  `mostrar_pie` VARCHAR(255) NULL,
  `formato_pie` VARCHAR(255) NULL,
  `numeracion` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_doc_seccion_pagina`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_end_informe_interno` (
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_union` INT NULL,
  `id_end` INT NULL,
  `cod_informe_lab` VARCHAR(255) NULL,
  `aviso_produccion` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_end_nota_operativa` (
  `id_end_nota_operativa` INT NOT NULL AUTO_INCREMENT,
  `texto` TEXT NULL,
  `prioridad` INT NULL,
  `f_crear` DATETIME NULL,
  `f_concluir` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_union` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `ambito_tipo` VARCHAR(255) NULL,
  `id_end` INT NULL,
  `id_end_remesa` INT NULL,
  `id_end_informe` INT NULL,
  `id_circuito` INT NULL,
  `cod_circuito` VARCHAR(255) NULL,
  `e_concluir` VARCHAR(255) NULL,
  `fecha_limite` DATE NULL,
  PRIMARY KEY (`id_end_nota_operativa`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_end_remesa_inspector` (
  `id_remesa_inspector` INT NOT NULL AUTO_INCREMENT,
  `id_end_remesa` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_inspector` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_remesa_inspector`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_end_remesa_plantilla_asunto` (
  `cod_plantilla` VARCHAR(255) NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `dodom_especificacion_porcentaje_end` (
  `id_especificacion_porc_end` INT NOT NULL AUTO_INCREMENT,
  `id_end` INT NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_especificacion` INT NULL,
  `id_tipo_union` INT NULL,
  `id_ubicacion` INT NULL,
  `id_diametro` INT NULL,
  `id_soldador` INT NULL,
  `id_wps` INT NULL,
  `porcentaje` DECIMAL(18,4) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_validar` VARCHAR(255) NULL,
  `f_validar` DATETIME NULL,
  `id_material` INT NULL,
  PRIMARY KEY (`id_especificacion_porc_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_estados_parte` (
  `id_estado_parte` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_tipo_estado` INT NULL,
  `id_parte` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_estado_parte`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_grupos_empleados` (
  `id_grupo_empleado` INT NOT NULL AUTO_INCREMENT,
  `cod_empleado` VARCHAR(64) NULL,
  `agrup_ver_partes` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_grupo_empleado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_HomologacionSoldadores` (
  `id_homologacion` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `id_wps` INT NULL,
  `f_homologacion` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_homologacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_HomologacionSoldadores_capacidad` (
  `id_capacidad` BIGINT NOT NULL AUTO_INCREMENT,
  `id_homologacion` INT NOT NULL,
  `proceso` VARCHAR(50) NULL,
  `tipo_aporte` VARCHAR(50) NULL,
  `origen` VARCHAR(20) NULL,
  `tipo_limite_espesor` VARCHAR(20) NULL,
  `p_number` VARCHAR(50) NULL,
  `f_number` VARCHAR(50) NULL,
  `espesor_mm_min` DECIMAL(10,3) NULL,
  `espesor_mm_max` DECIMAL(10,3) NULL,
  `espesor_mm_exacto` DECIMAL(10,3) NULL,
  `is_activa` TINYINT NOT NULL DEFAULT 1,
  `comentario` VARCHAR(500) NULL,
  `id_wps_origen` INT NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `f_mod` DATETIME NULL,
  `e_mod` VARCHAR(50) NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(50) NULL,
  PRIMARY KEY (`id_capacidad`),
  KEY (`id_homologacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `dodoM_import_diccionario` (
  `campo` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `is_importable` TINYINT(1) NULL,
  `tipo_dato` VARCHAR(255) NULL,
  `formato` VARCHAR(255) NULL,
  `is_id` TINYINT(1) NULL,
  `tabla_destino` VARCHAR(128) NULL,
  `columna_destino` VARCHAR(128) NULL,
  `id_tipo_fichero` INT NULL,
  `is_principal` TINYINT(1) NULL,
  `is_fecha` TINYINT(1) NULL,
  `is_eliminar` TINYINT(1) NULL,
  `orden_resolucion` INT NULL,
  `tabla_origen` VARCHAR(128) NULL,
  `col_or_id` VARCHAR(128) NULL,
  `col_or_lectura` VARCHAR(128) NULL,
  `campo_tabla_ids` VARCHAR(128) NULL,
  `col_or_id_aux1` VARCHAR(128) NULL,
  `col_or_id_aux2` VARCHAR(128) NULL,
  `col_or_id_aux3` VARCHAR(128) NULL,
  `col_or_id_aux4` VARCHAR(128) NULL,
  `col_dt_lectura` VARCHAR(128) NULL,
  `col_dt_id` VARCHAR(128) NULL,
  `col_dt_id_aux1` VARCHAR(128) NULL,
  `col_dt_id_aux2` VARCHAR(128) NULL,
  `col_dt_id_aux3` VARCHAR(128) NULL,
  `col_dt_id_aux4` VARCHAR(128) NULL,
  `modo_dml` VARCHAR(30) NULL,
  `id_etapa_destino` INT NULL,
  KEY (`id_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `dodoM_import_ficheros` (
  `id_fichero_csv` INT NOT NULL AUTO_INCREMENT,
  `id_tipo_fichero` INT NULL,
  `id_asunto` INT NULL,
  `cod_fichero_csv` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `estado_fase1_staging` VARCHAR(50) NULL,
  `hash_fichero` VARCHAR(255) NULL,
  `tamano` INT NULL,
  PRIMARY KEY (`id_fichero_csv`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_import_log` (
  `id_asunto` INT NULL,
  `id_fichero` INT NULL,
  `fase` VARCHAR(255) NULL,
  `campo` VARCHAR(255) NULL,
  `usuario` VARCHAR(255) NULL,
  `mensaje` TEXT NULL,
  `sql_texto` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_import_tipos_fichero` (
  `id_tipo_fichero` INT NULL,
  `cod_tipo_fichero` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ImportarExcel_ficheros` (
  `id_fichero` INT NOT NULL AUTO_INCREMENT,
  `f_creacion_fichero` DATETIME NULL,
  `id_asunto` INT NULL,
  `nombre_fichero` VARCHAR(255) NULL,
  `id_tipo_fichero_subir` INT NULL,
  `is_importado` TINYINT(1) NULL,
  `f_importacion` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_fichero`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ImportarExcel_ficheros_campos` (
  `id_campo_excel` INT NOT NULL AUTO_INCREMENT,
  `cod_campo_excel` VARCHAR(255) NULL,
  `type` VARCHAR(255) NULL,
  `id_tipo_fichero_subir` INT NULL,
  PRIMARY KEY (`id_campo_excel`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ImportarExcel_ficheros_desglose` (
  `cod_campo_excel` VARCHAR(255) NULL,
  `id_campo_excel` INT NULL,
  `type` VARCHAR(255) NULL,
  `id_fichero` INT NULL,
  `id_tipo_fichero_pestana` INT NULL,
  `linea_excel` VARCHAR(255) NULL,
  `valor` TEXT NULL,
  `is_gestionado` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_desglose` INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id_desglose`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ImportarExcel_pestanas` (
  `f_eliminar` DATETIME NULL,
  `is_importable` TINYINT(1) NULL,
  `id_tipo_fichero_subir` INT NULL,
  `id_tipo_fichero_pestana` INT NOT NULL AUTO_INCREMENT,
  `nombre_pestana` VARCHAR(255) NULL,
  `primera_columna` VARCHAR(10) NULL,
  `ultima_columna` VARCHAR(10) NULL,
  `fila_titulos` INT NULL,
  `primera_fila` INT NULL,
  PRIMARY KEY (`id_tipo_fichero_pestana`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ImportarExcel_tiposFicheros` (
  `id_tipo_fichero_subir` INT NOT NULL AUTO_INCREMENT,
  `cod_tipo_fichero_subir` VARCHAR(255) NULL,
  `nombre` VARCHAR(255) NULL DEFAULT '',
  `formato_fecha` VARCHAR(255) NULL DEFAULT '',
  `orden` VARCHAR(255) NULL DEFAULT '',
  PRIMARY KEY (`id_tipo_fichero_subir`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_informes_config_asunto` (
  `dia_inicio_semana` INT NULL,
  `id_asunto` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_mod` VARCHAR(64) NULL,
  `f_mod` DATETIME NULL,
  UNIQUE KEY `uk_id_asunto` (`id_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_informes_config_usuario` (
  `tipo_grafico` VARCHAR(255) NULL,
  `paleta` VARCHAR(255) NULL,
  `mostrar_leyenda` VARCHAR(255) NULL,
  `mostrar_etiquetas` VARCHAR(255) NULL,
  `efecto_3d` VARCHAR(255) NULL,
  `mostrar_cuadricula` VARCHAR(255) NULL,
  `angulo_etiquetas_x` VARCHAR(255) NULL,
  `eje_secundario_kg` DECIMAL(18,4) NULL,
  `granularidad` VARCHAR(255) NULL,
  `indice_medida_circular` INT NULL,
  `ultimo_contexto` VARCHAR(255) NULL,
  `modo_enfocado` VARCHAR(255) NULL,
  `modo_comparacion` VARCHAR(255) NULL,
  `id_tipo_union` INT NULL,
  `id_material` INT NULL,
  `cod_area` VARCHAR(255) NULL,
  `fecha_referencia` DATETIME NULL,
  `auth_id` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_mod` VARCHAR(64) NULL,
  `f_mod` DATETIME NULL,
  UNIQUE KEY `uk_auth_id` (`auth_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_laboratorio_inspector` (
  `id_inspector` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `nombre` VARCHAR(255) NULL,
  `id_laboratorio` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `activo` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_inspector`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lineaswm_datos_generales` (
  `id_linea` INT NULL,
  `id_circ_categoria` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lineaswm_datos_pruebas` (
  `presion` VARCHAR(255) NULL,
  `id_linea` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lineaswm_fluidos` (
  `id_circ_fluido` INT NOT NULL AUTO_INCREMENT,
  `cod_circ_fluido` VARCHAR(255) NULL,
  PRIMARY KEY (`id_circ_fluido`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lineaswm_numero_linea` (
  `id_n_linea` INT NOT NULL AUTO_INCREMENT,
  `cod_n_linea` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_n_linea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_linelist_proceso` (
  `origen` VARCHAR(255) NULL,
  `pid` VARCHAR(255) NULL,
  `press_dis` VARCHAR(255) NULL,
  `id_linea` INT NULL,
  `id_asunto` INT NULL,
  `temp_dis` VARCHAR(255) NULL,
  `diam_inch` VARCHAR(255) NULL,
  `unidad` VARCHAR(255) NULL,
  `cod_fluido` VARCHAR(255) NULL,
  `num_linea` INT NULL,
  `linea_norm` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_log` (
  `id_log` INT NOT NULL AUTO_INCREMENT,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `procedimiento` VARCHAR(255) NULL,
  `tabla` VARCHAR(255) NULL,
  `actualizados` TEXT NULL,
  `historicos` TEXT NULL,
  `consultas` TEXT NULL,
  PRIMARY KEY (`id_log`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_cola_subida` (
  `id_cola` INT NOT NULL AUTO_INCREMENT,
  `estado` VARCHAR(32) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_tramo` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `cod_batch` VARCHAR(255) NULL,
  `cod_informe` VARCHAR(255) NULL,
  `id_informe` INT NULL,
  `fecha_informe` DATETIME NULL,
  `resultado` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_autorizar` VARCHAR(255) NULL,
  `intentos` INT NULL,
  `resultado_subida` TEXT NULL,
  `f_subida` DATETIME NULL,
  `id_union` INT NULL,
  `rep_lornerel` VARCHAR(255) NULL,
  `fecha_lornerel` VARCHAR(40) NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `hora` VARCHAR(255) NULL,
  `isometrico` TINYINT(1) NULL,
  `union_cod` VARCHAR(255) NULL,
  `vivo` VARCHAR(255) NULL,
  `id_end` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_cola`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_cola_union` (
  `id_cola` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_isometrico` INT NULL,
  `id_tramo` INT NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_tramo` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `weld_size` VARCHAR(255) NULL,
  `espesor` VARCHAR(50) NULL,
  `weld_cat` VARCHAR(255) NULL,
  `weld_type` VARCHAR(255) NULL,
  `rework_code` VARCHAR(255) NULL,
  `id_union_original` INT NULL,
  `id_fichero_verificado` INT NULL,
  `f_verificacion` DATETIME NULL,
  `estado` VARCHAR(32) NULL,
  `resultado` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `intentos` INT NULL,
  `f_creacion` DATETIME NULL,
  `e_autorizar` INT NULL,
  PRIMARY KEY (`id_cola`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_cola_weld` (
  `id_cola_weld` INT NOT NULL AUTO_INCREMENT,
  `estado` VARCHAR(32) NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_union` INT NULL,
  `id_informe` INT NULL,
  `id_end` INT NULL,
  `e_autorizar` VARCHAR(255) NULL,
  `id_end_remesa` INT NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `cod_informe` VARCHAR(255) NULL,
  `fecha_informe` DATETIME NULL,
  `resultado` TEXT NULL,
  `e_crear` INT NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_cola_weld`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_credenciales_usuario` (
  `ep_password_enc` VARCHAR(255) NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `ep_username` VARCHAR(255) NULL,
  `auto_autorizar_15min` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL,
  `f_actualizado` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_end_mapeo` (
  `id_end` INT NULL,
  `f_eliminar` DATETIME NULL,
  `flg_subible` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_lornerel_sobrescritura` (
  `id_cola` INT NULL,
  `id_asunto` INT NULL,
  `id_union` INT NULL,
  `id_informe` INT NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_tramo` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `rep_esperado` VARCHAR(255) NULL,
  `fecha_esperada` VARCHAR(40) NULL,
  `origen_valor` VARCHAR(255) NULL,
  `f_valor` DATETIME NULL,
  `rep_nuevo` VARCHAR(255) NULL,
  `fecha_nueva` DATETIME NULL,
  `motivo` VARCHAR(255) NULL,
  `estado` VARCHAR(32) NULL,
  `e_autorizar` VARCHAR(255) NULL,
  `f_autorizar` DATETIME NULL,
  `f_caducidad` DATETIME NULL,
  `resultado` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mail_configuracion_descarga` (
  `id_cuenta_mail_solvirel` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `cuenta_mail_solvirel` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `ruta_destino_ficheros` VARCHAR(255) NULL,
  `ruta_previsualizar` VARCHAR(255) NULL,
  `id_tipo_fichero` INT NULL,
  PRIMARY KEY (`id_cuenta_mail_solvirel`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mail_password` (
  `id_cuenta_mail_solvirel` INT NOT NULL AUTO_INCREMENT,
  `password` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_cuenta_mail_solvirel`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mail_uids_email_descargados` (
  `id_list_uid` INT NOT NULL AUTO_INCREMENT,
  `id_cuenta_mail_solvirel` INT NULL,
  `cod_list_uid` VARCHAR(255) NULL,
  `is_completo` TINYINT(1) NULL,
  `f_mail` DATETIME NULL,
  `from_` VARCHAR(255) NULL,
  `from_limpio` VARCHAR(255) NULL,
  `subject` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_list_uid`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mail_uids_email_hash_files` (
  `id_hash_file` INT NOT NULL AUTO_INCREMENT,
  `nombre_file` VARCHAR(255) NULL,
  `id_list_uid` INT NULL,
  `id_tipo_fichero` INT NULL,
  `is_gestionado` INT NULL,
  `hash_file` VARCHAR(255) NULL,
  `id_upload` INT NULL,
  `extension` VARCHAR(50) NULL,
  `is_descargado` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_hash_file`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mail_uids_email_no_descargados` (
  `cod_list_uid` VARCHAR(255) NULL,
  `from_` VARCHAR(255) NULL,
  `from_limpio` VARCHAR(255) NULL,
  `f_mail` DATETIME NULL,
  `subject` TEXT NULL,
  `is_completo` TINYINT(1) NULL,
  `id_cuenta_mail_solvirel` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_marcado_union_en_campo` (
  `id_marcaje_localizacion` INT NOT NULL AUTO_INCREMENT,
  `f_marcado` DATETIME NULL,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_marcaje_localizacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_material_aporte_colada_vigencia` (
  `id_colada_vigencia` INT NOT NULL AUTO_INCREMENT,
  `colada` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `id_material_base` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_inicio` DATETIME NULL,
  `f_fin` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  PRIMARY KEY (`id_colada_vigencia`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones` (
  `id_combinaciones` INT NOT NULL AUTO_INCREMENT,
  `id_grupo_diametro` INT NULL,
  `id_grupo_tipo_union` INT NULL,
  `id_ubicacion` INT NULL,
  `id_grupo_schedule` INT NULL,
  `id_grupo_rating` INT NULL,
  `id_grupo_materiales` INT NULL,
  `id_grupo_tipo_equipo` INT NULL,
  `id_grupo_unidad_medida` INT NULL,
  PRIMARY KEY (`id_combinaciones`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones_base` (
  `elementos_combinables` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_combinaciones` INT NULL,
  `cod_combinaciones` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones_base_caracteristicas` (
  `id_caracteristica` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_combinaciones` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones_hash` (
  `id_combinaciones` INT NULL,
  `hash_caracteristica` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `diametro` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `material` VARCHAR(255) NULL,
  `rating` VARCHAR(255) NULL,
  `schedule` VARCHAR(255) NULL,
  `tipo_union` VARCHAR(255) NULL,
  `zona_trabajo` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones_preciario` (
  `id_combinaciones_preciario` INT NOT NULL AUTO_INCREMENT,
  `coeficiente` DECIMAL(18,4) NULL,
  `id_combinaciones_hash` INT NULL,
  `id_tipo_equipo` INT NULL,
  `id_tarea_tipo` INT NULL,
  `id_grupo_unidad_medida_datos` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_preciario` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_combinaciones` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_grupo_unidad_medida` INT NULL,
  PRIMARY KEY (`id_combinaciones_preciario`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_combinaciones_tipo` (
  `id_combinaciones_hash` INT NULL,
  `id_combinaciones` INT NULL,
  `id_diametro` INT NULL,
  `id_schedule` INT NULL,
  `id_rating` INT NULL,
  `id_material` INT NULL,
  `id_tipo_union` INT NULL,
  `id_ubicacion` INT NULL,
  `id_tipo_pieza` INT NULL,
  `hash_combinacion` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_diametro_datos` (
  `id_diametro` INT NULL,
  `id_grupo_diametro` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_materiales_datos` (
  `id_material` INT NULL,
  `id_grupo_materiales` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_rating_datos` (
  `id_rating` INT NULL,
  `id_grupo_rating` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_schedule_datos` (
  `id_schedule` INT NULL,
  `id_grupo_schedule` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_tipo_equipo` (
  `cod_grupo_unidad_medida` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `fin` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `inicio` VARCHAR(255) NULL,
  `id_grupo_tipo_equipo` INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id_grupo_tipo_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_tipo_equipo_datos` (
  `id_tipo_equipo` INT NULL,
  `id_grupo_tipo_equipo` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_tipo_union_datos` (
  `id_tipo_union` INT NULL,
  `id_grupo_tipo_union` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_unidad_medida` (
  `id_grupo_unidad_medida` INT NOT NULL AUTO_INCREMENT,
  `cod_grupo_unidad_medida` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `cod` VARCHAR(255) NULL,
  `inicio` VARCHAR(255) NULL,
  `fin` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_grupo_unidad_medida`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_mediciones_grupo_unidad_medida_datos` (
  `id_grupo_unidad_medida_datos` INT NOT NULL AUTO_INCREMENT,
  `id_grupo_unidad_medida` INT NULL,
  `id_unidad_medida` INT NULL,
  `inicio` VARCHAR(255) NULL,
  `fin` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_grupo_unidad_medida_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_motivos_genericos_nueva_union` (
  `id_motivo_nueva_union` INT NOT NULL AUTO_INCREMENT,
  `descripcion` TEXT NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_motivo_nueva_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_motivos_rechazo` (
  `id_motivo_rechazo` INT NOT NULL AUTO_INCREMENT,
  `codigo` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `categoria` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `activo` TINYINT(1) NULL,
  PRIMARY KEY (`id_motivo_rechazo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_motivos_rechazo_alias` (
  `nombre_cliente` VARCHAR(255) NULL,
  `id_motivo_rechazo` INT NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `activo` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_nde_field_dia` (
  `fecha` DATETIME NULL,
  `id_fichero_nde` INT NULL,
  `id_asunto` INT NULL,
  `ambito` VARCHAR(255) NULL,
  `cod_nde` VARCHAR(255) NULL,
  `pending_report` VARCHAR(255) NULL,
  `pending_lornerel` VARCHAR(255) NULL,
  `pending_access` VARCHAR(255) NULL,
  `pending` VARCHAR(255) NULL,
  `id_fichero_wdump` INT NULL,
  `f_wdump` DATETIME NULL,
  `alta_report_dia` VARCHAR(255) NULL,
  `f_calculo` DATETIME NULL,
  `e_calculo` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_nde_field_dia_detalle` (
  `cod_nde` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_end_requerido` INT NULL,
  `id_asunto` INT NULL,
  `fecha` DATETIME NULL,
  `ambito` VARCHAR(255) NULL,
  `categoria` VARCHAR(255) NULL,
  `id_end` INT NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `cod_remesa` VARCHAR(255) NULL,
  `fecha_remesa` DATETIME NULL,
  `cod_informe` VARCHAR(255) NULL,
  `fecha_informe` DATETIME NULL,
  `estado_cola` VARCHAR(32) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_nde_field_ep_dia` (
  `id_fichero_nde` INT NULL,
  `cod_nde` VARCHAR(255) NULL,
  `orden` INT NULL,
  `total_joints` INT NULL,
  `req_nde_total` VARCHAR(255) NULL,
  `joints_welded` VARCHAR(255) NULL,
  `required_nde` VARCHAR(255) NULL,
  `tested` VARCHAR(255) NULL,
  `to_test` VARCHAR(255) NULL,
  `accepted` VARCHAR(255) NULL,
  `rejected` VARCHAR(255) NULL,
  `repair_done` VARCHAR(255) NULL,
  `to_repair` VARCHAR(255) NULL,
  `tracers_selected` VARCHAR(255) NULL,
  `tracers_to_select` VARCHAR(255) NULL,
  `remarks` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_nde_field_fichero` (
  `id_fichero_nde` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `hash_fichero` VARCHAR(255) NULL,
  `ambito` VARCHAR(255) NULL,
  `fecha_datos` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `nombre_fichero` VARCHAR(255) NULL,
  `tamano` INT NULL,
  `proyecto` VARCHAR(255) NULL,
  `sub_con_code` VARCHAR(255) NULL,
  `contenido` LONGBLOB NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_fichero_nde`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_avances_equipos` (
  `id_avance_equipo` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_fase_aplicada` INT NULL,
  `avance` DECIMAL(18,4) NULL,
  `f_anular` DATETIME NULL,
  `id_unidad_equipo` INT NULL,
  `f_avance` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_fase_tipo_equipo` INT NULL,
  PRIMARY KEY (`id_avance_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_carga` (
  `tipo_subwin` VARCHAR(255) NULL,
  `id_ot` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_ce_comprometido` (
  `id_norravex_ce_comprometido` INT NOT NULL AUTO_INCREMENT,
  `id_ot` INT NULL,
  `c_comprometido` DECIMAL(18,4) NULL,
  `id_preciario` INT NULL,
  `f_eliminar` DATETIME NULL,
  `comprometido` VARCHAR(255) NULL,
  `comprometido_Ot` VARCHAR(255) NULL,
  `mod_contrato` VARCHAR(255) NULL,
  `moi_contrato` VARCHAR(255) NULL,
  `importe` DECIMAL(18,4) NULL,
  `asunto_cert` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `gb_cabecera_ot_control_economico_` VARCHAR(255) NULL,
  PRIMARY KEY (`id_norravex_ce_comprometido`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_ce_ejecutado` (
  `id_norravex_ce_ejecutado` INT NOT NULL AUTO_INCREMENT,
  `id_ot` INT NULL,
  `c_ejecutado` DECIMAL(18,4) NULL,
  `id_preciario` INT NULL,
  `f_eliminar` DATETIME NULL,
  `ejecutado` VARCHAR(255) NULL,
  `comentario` TEXT NULL,
  `f_ejecutar` DATETIME NULL,
  `ejecutado_Ot` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_norravex_ce_ejecutado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_ce_estimado` (
  `id_norravex_ce_estimado` INT NOT NULL AUTO_INCREMENT,
  `id_ot` INT NULL,
  `c_estimado` DECIMAL(18,4) NULL,
  `id_preciario` INT NULL,
  `f_eliminar` DATETIME NULL,
  `estimado` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_norravex_ce_estimado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_contrato_unidad` (
  `id_contrato_unidad` INT NOT NULL AUTO_INCREMENT,
  `id_unidad` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_contrato_cliente` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_contrato_unidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_descarga_certificaciones` (
  `id_fichero_certificaciones` INT NOT NULL AUTO_INCREMENT,
  `estado` VARCHAR(255) NULL,
  `id_ot` INT NULL,
  `Certificación` VARCHAR(255) NULL,
  `Descrip` VARCHAR(255) NULL,
  `Revisión` VARCHAR(255) NULL,
  `Fecha` DATETIME NULL,
  `Contrato` VARCHAR(255) NULL,
  `Importe` DECIMAL(18,4) NULL,
  `Coordinador` VARCHAR(255) NULL,
  `COMENTARIOS` TEXT NULL,
  `f_eliminar` DATETIME NULL,
  `Acta` VARCHAR(255) NULL,
  `Imputación` VARCHAR(255) NULL,
  `Autorización` VARCHAR(255) NULL,
  `NOT` VARCHAR(255) NULL,
  `Acta 1` VARCHAR(255) NULL,
  `COMENTARIOS SUPERVISOR` VARCHAR(255) NULL,
  `Descrip. Trabajo` VARCHAR(255) NULL,
  `Fecha certificación` DATETIME NULL,
  `Imputación 1` VARCHAR(255) NULL,
  PRIMARY KEY (`id_fichero_certificaciones`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_documentacion` (
  `id_documento` INT NULL,
  `cod_documento` VARCHAR(255) NULL,
  `observaciones` TEXT NULL,
  `id_ot` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `origen_documento` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_equipos` (
  `id_equipo` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_cliente` INT NULL,
  `id_tipo_equipo` INT NULL,
  `cod_equipo` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_equipos_ots_produccion` (
  `id_equipo_ot` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_ot` INT NULL,
  `id_unidad_equipo` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_equipo` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_equipo_ot`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_etapas_produccion` (
  `id_etapa_produccion` INT NOT NULL AUTO_INCREMENT,
  `etapa_produccion` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `is_spool` TINYINT(1) NULL,
  PRIMARY KEY (`id_etapa_produccion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_fases` (
  `id_fase` INT NOT NULL AUTO_INCREMENT,
  `cod_fase` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `is_soldada` TINYINT(1) NULL,
  `is_ensayos` TINYINT(1) NULL,
  `is_prefabricacion` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_fase`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_fases_aplicadas` (
  `id_fase_aplicada` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_unidad_equipo` INT NULL,
  `id_fase_tipo_equipo` INT NULL,
  `f_anular` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_fase_aplicada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_fases_tipo_equipo` (
  `id_fase_tipo_equipo` INT NOT NULL AUTO_INCREMENT,
  `id_fase` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_tipo_equipo` INT NULL,
  `orden` INT NULL,
  `peso` DECIMAL(18,4) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_fase_tipo_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_tipo_equipo` (
  `id_tipo_equipo` INT NOT NULL AUTO_INCREMENT,
  `cod_tipo_equipo` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_tipo_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_unidad` (
  `id_unidad` INT NOT NULL AUTO_INCREMENT,
  `n_unidad` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cod_unidad` VARCHAR(255) NULL,
  `abreviatura` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_unidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_unidad_equipo` (
  `id_unidad_equipo` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_contrato_unidad` INT NULL,
  `id_equipo` INT NULL,
  `f_anular` DATETIME NULL,
  `id_zona_solvirel` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_unidad_equipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_norravex_zona_solvirel` (
  `id_zona_solvirel` INT NOT NULL AUTO_INCREMENT,
  `cod_zona_solvirel` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_proceso_seleccion` INT NULL,
  PRIMARY KEY (`id_zona_solvirel`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots` (
  `id_ot` INT NOT NULL AUTO_INCREMENT,
  `cod_ot` VARCHAR(255) NULL,
  `indice` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `ot_tnp` VARCHAR(255) NULL,
  `id_asunto_certif` INT NULL,
  `id_ot_t_estado` INT NULL,
  `f_anular` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_ot`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_datos` (
  `id_ot_datos` INT NOT NULL AUTO_INCREMENT,
  `observaciones` TEXT NULL,
  `id_ot` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_tnp` INT NULL,
  PRIMARY KEY (`id_ot_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_datos_cliente` (
  `id_ot_datos_cliente` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_ot` INT NULL,
  `contrato_certificacion` VARCHAR(255) NULL,
  `id_tipo_not` INT NULL,
  `id_supervisor` INT NULL,
  `descripcion` TEXT NULL,
  `tag` VARCHAR(191) NULL,
  `imputacion` VARCHAR(255) NULL,
  `autorizacion` VARCHAR(255) NULL,
  `certificacion` VARCHAR(255) NULL,
  `estado_certificacion` VARCHAR(255) NULL,
  `acta` VARCHAR(255) NULL,
  `Certificación` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_ot_datos_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_estados` (
  `id_ot_estado` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_ot` INT NULL,
  `id_ot_t_estado` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_ot_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_fechas` (
  `id_ot_fecha` INT NOT NULL AUTO_INCREMENT,
  `f_fin` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_ot` INT NULL,
  `f_inicio` DATETIME NULL,
  `f_certificacion` DATETIME NULL,
  `f_prevista_fin` DATETIME NULL,
  `cantidad` INT NULL,
  `cod_autorizacion` VARCHAR(255) NULL,
  `cod_contratista` VARCHAR(255) NULL,
  `cod_imputacion` VARCHAR(255) NULL,
  `cod_ot` VARCHAR(255) NULL,
  `contrato` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `horas_hombre` DECIMAL(18,4) NULL,
  `indice` INT NULL,
  `linea` VARCHAR(255) NULL,
  `linea_autorizacion` VARCHAR(255) NULL,
  `linea_imputacion` VARCHAR(255) NULL,
  `partida` VARCHAR(255) NULL,
  `precio_unitario` DECIMAL(18,4) NULL,
  `tag` VARCHAR(191) NULL,
  `unidad` VARCHAR(255) NULL,
  PRIMARY KEY (`id_ot_fecha`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_lineas_preciario` (
  `id_ot_lineas_preciario` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_ot` INT NULL,
  `id_preciario` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `cantidad` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_ot_lineas_preciario`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tipos_estados` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `cod_ot_t_estado` VARCHAR(255) NULL,
  `id_ot_t_estado` INT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps` (
  `id_tnp` INT NOT NULL AUTO_INCREMENT,
  `id_ot` INT NULL,
  `id_ot_tnp_t_estado` INT NULL,
  `f_eliminar` DATETIME NULL,
  `numero_tnp` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_tnp`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps_estados` (
  `id_ot_tnp_estado` INT NOT NULL AUTO_INCREMENT,
  `id_tnp` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_ot` INT NULL,
  `id_ot_tnp_t_estado` INT NULL,
  PRIMARY KEY (`id_ot_tnp_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps_tipos_estados` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `cod_ot_tnp_t_estado` VARCHAR(255) NULL,
  `id_ot_tnp_t_estado` INT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps_valoracion_lineas` (
  `id_tnp_valoracion_revision` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps_valoracion_revision` (
  `id_tnp_valoracion_revision` INT NOT NULL AUTO_INCREMENT,
  `id_tnp` INT NULL,
  `num_rev` INT NULL,
  PRIMARY KEY (`id_tnp_valoracion_revision`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_ots_tnps_valoracion_revision_estados` (
  `id_tnp_valoracion_revision_estado` INT NOT NULL AUTO_INCREMENT,
  `id_tnp_valoracion_revision` INT NULL,
  `id_ot_tnp_t_estado` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_tnp_valoracion_revision_estado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_partes_horas` (
  `id_parte` INT NOT NULL AUTO_INCREMENT,
  `fecha` DATE NULL,
  `f_eliminar` DATETIME NULL,
  `responsable` VARCHAR(255) NULL,
  `observaciones` TEXT NULL,
  `id_parte_nobita` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_parte`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_partes_horas_datos` (
  `id_parte_datos` INT NOT NULL AUTO_INCREMENT,
  `id_parte` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_subasunto` INT NULL,
  `taller` VARCHAR(255) NULL,
  `hcl` DECIMAL(18,2) NULL,
  `grabar_cliente` VARCHAR(255) NULL,
  `entregado_cliente` VARCHAR(255) NULL,
  `id_ot` INT NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `id_tipo_hora_cliente` INT NULL,
  `id_tipo_hora` INT NULL,
  `nocturna` VARCHAR(255) NULL,
  `festiva` VARCHAR(255) NULL,
  `id_cod_improductivo` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `hr` DECIMAL(18,2) NULL,
  `plus` VARCHAR(255) NULL,
  `administracion` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_parte_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_partes_personal_relleno` (
  `id_personal_relleno` INT NOT NULL AUTO_INCREMENT,
  `cod_empleado` VARCHAR(64) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_personal_relleno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_pe_accion_marcaje` (
  `id_pe_accion` INT NOT NULL AUTO_INCREMENT,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `tipo_accion` VARCHAR(255) NULL,
  `canal_ui` VARCHAR(255) NULL,
  `tabla_afectada` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `cod_end_remesa` VARCHAR(255) NULL,
  `cod_end_informe` VARCHAR(255) NULL,
  `detalle` TEXT NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `procedimiento` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_end` INT NULL,
  `id_end_requerido` INT NULL,
  `id_end_requerido_r_i` INT NULL,
  `id_end_remesa` INT NULL,
  `id_end_informe` INT NULL,
  `ids_afectados` TEXT NULL,
  `id_dodo_log` INT NULL,
  PRIMARY KEY (`id_pe_accion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_pe_informe_pdf_evento` (
  `id_evento` INT NOT NULL AUTO_INCREMENT,
  `id_upload_informe` INT NULL,
  `id_end_informe` INT NULL,
  `id_asunto` INT NULL,
  `id_end` INT NULL,
  `hash_md5` VARCHAR(64) NULL,
  `cod_sugerido` VARCHAR(255) NULL,
  `cod_confirmado` VARCHAR(255) NULL,
  `id_lab_sugerido` INT NULL,
  `id_lab_confirmado` INT NULL,
  `f_sugerida` DATE NULL,
  `f_confirmada` DATE NULL,
  `texto_muestra` TEXT NULL,
  `confianza` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_evento`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_pe_informe_pdf_patron` (
  `id_patron` INT NOT NULL AUTO_INCREMENT,
  `tipo_patron` VARCHAR(255) NULL,
  `clave` VARCHAR(255) NULL,
  `valor_int` VARCHAR(255) NULL,
  `valor_txt` VARCHAR(255) NULL,
  `id_laboratorio` INT NULL,
  `id_end` INT NULL,
  `peso` DECIMAL(18,4) NULL,
  `id_asunto` INT NULL,
  `activo` TINYINT(1) NULL,
  `aciertos` INT NULL,
  `f_ultimo_acierto` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_patron`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_pe_recalc_cola` (
  `id_recalc_cola` BIGINT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `procesado` TINYINT NOT NULL DEFAULT 0,
  `id_union` INT NULL,
  `origen` VARCHAR(50) NULL,
  `detalle` VARCHAR(500) NULL,
  `f_crear` DATETIME NULL,
  `f_procesado` DATETIME NULL,
  PRIMARY KEY (`id_recalc_cola`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_alcance` (
  `id_alcance` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_modif` VARCHAR(64) NULL,
  `nombre` VARCHAR(255) NULL,
  `nombre_tecnico` VARCHAR(255) NULL,
  `n_filas` INT NULL,
  `n_pares` INT NULL,
  `welding_completo` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `f_modif` DATETIME NULL,
  `hora` VARCHAR(255) NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `campo_taller` VARCHAR(16) NULL,
  `fecha_soldado` DATETIME NULL,
  `min_coincidencias` INT NULL,
  `ends_ids` VARCHAR(1000) NULL,
  PRIMARY KEY (`id_alcance`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_alcance_union` (
  `cod_isometrico` VARCHAR(255) NULL,
  `cod_tramo` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_end` VARCHAR(255) NULL,
  `id_alcance` INT NULL,
  `f_eliminar` DATETIME NULL,
  `isometrico` TINYINT(1) NULL,
  `union_cod` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_end` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_ambito_estado` (
  `id_end` INT NULL,
  `total_uniones` INT NULL,
  `end_requeridos` VARCHAR(255) NULL,
  `end_realizados` VARCHAR(255) NULL,
  `ambito_id` INT NULL,
  `id_asunto` INT NULL,
  `ambito` VARCHAR(255) NULL,
  `end_pendientes` VARCHAR(255) NULL,
  `f_calculo` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_batch` (
  `id_batch` INT NOT NULL AUTO_INCREMENT,
  `batch_no_ep` VARCHAR(255) NULL,
  `id_soldador` INT NULL,
  `id_wps` INT NULL,
  `porcentaje` DECIMAL(18,4) NULL,
  `tamano_bloque` INT NULL,
  `uniones_asignadas` VARCHAR(255) NULL,
  `ensayo_realizado` VARCHAR(255) NULL,
  `f_cierre` DATETIME NULL,
  `id_end` INT NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_union_ensayo_recomendada` INT NULL,
  `id_union_ensayo` INT NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_batch`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_batch_col_ep` (
  `cod_end` VARCHAR(255) NULL,
  `columna_ep` VARCHAR(255) NULL,
  `activo` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_batch_union` (
  `id_union` INT NULL,
  `id_batch` INT NULL,
  `posicion_en_batch` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_criterio` (
  `id_criterio` INT NOT NULL AUTO_INCREMENT,
  `codigo` VARCHAR(255) NULL,
  `etiqueta` VARCHAR(255) NULL,
  `columna_regla` VARCHAR(255) NULL,
  `orden_default` INT NULL,
  `usa_grupo_tu` TINYINT(1) NULL,
  `sql_listado` TEXT NULL,
  `sql_filtro` TEXT NULL,
  `columna_cod` VARCHAR(255) NULL,
  `tabla_join` VARCHAR(255) NULL,
  `join_regla` VARCHAR(255) NULL,
  `columna_cod_join` VARCHAR(255) NULL,
  `obligatorio` TINYINT(1) NULL,
  `visible_ui` TINYINT(1) NULL,
  `es_regla` TINYINT(1) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_criterio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_informe_col_ep` (
  `cod_end` VARCHAR(255) NULL,
  `columna_report` VARCHAR(255) NULL,
  `columna_fecha` DATETIME NULL,
  `activo` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_porcentaje_end_ut_rx_override` (
  `id_ut_rx_override` INT NOT NULL AUTO_INCREMENT,
  `end_ut_rx` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_ut_rx_override`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_reversiones_grupo_calidad_produccion` (
  `departamento` VARCHAR(255) NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes` (
  `id_soporte` INT NOT NULL AUTO_INCREMENT,
  `nombre` VARCHAR(255) NULL,
  `id_isometrico` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_tramo` INT NULL,
  `cantidad` INT NULL,
  `id_tipo_soporte` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `peso` DECIMAL(12,3) NULL,
  PRIMARY KEY (`id_soporte`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_despiece` (
  `id_despiece` INT NOT NULL AUTO_INCREMENT,
  `peso` DECIMAL(18,4) NULL,
  `id_soporte` INT NULL,
  `f_eliminar` DATETIME NULL,
  `pieza` VARCHAR(255) NULL,
  `merma` VARCHAR(255) NULL,
  `relevancia` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_despiece`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_fechas` (
  `id_soporte_fechas` INT NOT NULL AUTO_INCREMENT,
  `cod_soporte_fechas` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `orden_tabla` INT NULL,
  PRIMARY KEY (`id_soporte_fechas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_fechas_datos` (
  `id_soporte_fechas_datos` INT NOT NULL AUTO_INCREMENT,
  `f_etapa` DATETIME NULL,
  `id_soporte` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_soporte_fechas` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_soporte_fechas_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_fechas_datos_despiece` (
  `id_despiece_fechas_datos` INT NOT NULL AUTO_INCREMENT,
  `id_despiece` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_despiece_fechas` INT NULL,
  `f_etapa` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_despiece_fechas_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_tipos` (
  `id_tipo_soporte` INT NOT NULL AUTO_INCREMENT,
  `tipo_soporte` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_soporte`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_soportes_union` (
  `id_soporte` INT NULL,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tablas_dataset` (
  `id_tabla` INT NOT NULL AUTO_INCREMENT,
  `indice` INT NULL,
  `cod_tabla` VARCHAR(255) NULL,
  `dataset_principal` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tabla`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tarea_pendiente` (
  `id_tarea` INT NOT NULL AUTO_INCREMENT,
  `e_asignado` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_concluir` DATETIME NULL,
  `e_concluir` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `origen_tipo` VARCHAR(32) NULL,
  `texto` VARCHAR(500) NULL,
  `prioridad` INT NULL,
  `fecha_prevista` DATE NULL,
  `referencia` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `id_end` INT NULL,
  `id_end_requerido` INT NULL,
  `id_end_remesa` INT NULL,
  `id_end_informe` INT NULL,
  `id_alcance` INT NULL,
  `id_cola_lornerel` BIGINT NULL,
  `id_circuito` INT NULL,
  `id_isometrico` INT NULL,
  `id_tramo` INT NULL,
  `id_material` INT NULL,
  PRIMARY KEY (`id_tarea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_telemetria_ui` (
  `accion` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `ms_total` INT NULL,
  `ms_sql` INT NULL,
  `ms_cpu` INT NULL,
  `filas` VARCHAR(255) NULL,
  `usuario` VARCHAR(255) NULL,
  `version_app` VARCHAR(20) NULL,
  `entorno` VARCHAR(255) NULL,
  `contexto` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `p95_ms` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_temporal_datos_sdt` (
  `id_equipo` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_temporal_horas_tnps` (
  `horas` DECIMAL(18,4) NULL,
  `id_tnp_valoracion_revision` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tipificado_fase_tarea` (
  `id_fase_tarea` INT NOT NULL AUTO_INCREMENT,
  `id_fase_aplicada` INT NULL,
  `id_tipificado_tarea` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_fase_tarea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tipificado_tareas` (
  `id_tipificado_tarea` INT NOT NULL AUTO_INCREMENT,
  `id_tarea_tipo` INT NULL,
  `id_unidad_equipo` INT NULL,
  `f_eliminar` DATETIME NULL,
  `descripcion` TEXT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_tipificado_tarea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tipificado_tareas_iso` (
  `id_tipificado_tarea` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_isometrico` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `avance_tarea` DECIMAL(18,4) NULL,
  `fecha` DATETIME NULL,
  `pulgadas_tarea` DECIMAL(18,4) NULL,
  `porc_avance` DECIMAL(18,4) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tipificado_tareas_tipo` (
  `id_tarea_tipo` INT NOT NULL AUTO_INCREMENT,
  `descripcion` TEXT NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_tarea_tipo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tipos_pieza_material` (
  `id_tipo_pieza` INT NOT NULL AUTO_INCREMENT,
  `cod_tipo_pieza` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_pieza`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tmp_avances_planificados` (
  `avance` DECIMAL(18,4) NULL,
  `f_avance` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_tramos_fechas_datos` (
  `id_fecha_datos` INT NOT NULL AUTO_INCREMENT,
  `id_tramo` INT NULL,
  `id_etapa_produccion` INT NULL,
  `f_eliminar` DATETIME NULL,
  `f_etapa` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_fecha_datos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_uploads_plantilla_dosier` (
  `id_upload` INT NULL,
  `id_doc_plantilla` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wm_iso_cadena_cfg` (
  `id_isometrico` INT NULL,
  `id_cadena` INT NULL,
  `f_eliminar` DATETIME NULL,
  `sentido` VARCHAR(255) NULL,
  `etiqueta` VARCHAR(255) NULL,
  `revisada` TINYINT(1) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  UNIQUE KEY `uk_id_isometrico_id_cadena` (`id_isometrico`, `id_cadena`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wm_tipo_pieza_elemento` (
  `id_tipo_pieza` INT NULL,
  `tipo_pieza_material` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wm_union_baja_hist` (
  `id_union` INT NULL,
  `id_asunto` INT NULL,
  `id_isometrico` INT NULL,
  `cod_union` VARCHAR(255) NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `accion` VARCHAR(255) NULL,
  `e_accion` VARCHAR(255) NULL,
  `f_accion` DATETIME NULL,
  `origen` VARCHAR(255) NULL,
  `nota` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wm_union_cadena` (
  `id_union` INT NULL,
  `id_cadena` INT NULL,
  `id_isometrico` INT NULL,
  `orden` INT NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  UNIQUE KEY `uk_id_union` (`id_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wm_union_tecnica_rx` (
  `tecnica_auto` VARCHAR(255) NULL,
  `tecnica_override` VARCHAR(255) NULL,
  `tecnica_efectiva` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_modif` VARCHAR(64) NULL,
  `f_modif` DATETIME NULL,
  UNIQUE KEY `uk_id_union` (`id_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_wps_no_homologado_log` (
  `id_no_homologado_log` BIGINT NOT NULL AUTO_INCREMENT,
  `id_wps_requerido` INT NULL,
  `id_union` INT NULL,
  `f_crear` DATETIME NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `decision_guardar` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_soldado` DATETIME NULL,
  `mensaje_validacion` TEXT NULL,
  `proceso_soldadura` VARCHAR(255) NULL,
  PRIMARY KEY (`id_no_homologado_log`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `emails_zimbra` (
  `id_email` INT NOT NULL AUTO_INCREMENT,
  `email` VARCHAR(255) NULL,
  PRIMARY KEY (`id_email`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `empleados` (
  `apellidos` VARCHAR(255) NULL,
  `nombre` VARCHAR(255) NULL,
  `cod_empleado` INT NOT NULL AUTO_INCREMENT,
  `cod_soldador` VARCHAR(255) NULL,
  `nombre_completo` VARCHAR(255) NULL,
  `nacionalidad` VARCHAR(255) NULL,
  `dni_sf` VARCHAR(255) NULL,
  `dni_letra` VARCHAR(255) NULL,
  `dni_x` VARCHAR(255) NULL,
  `is_origen` VARCHAR(50) NULL,
  `is_activo_doraemom` TINYINT(1) NULL,
  `cod_RRHH` VARCHAR(255) NULL,
  `id_email` INT NULL,
  `cod_soldador_Portugal` VARCHAR(255) NULL,
  `dni` VARCHAR(255) NULL,
  `delegacion_domicilio` VARCHAR(255) NULL,
  `oficio` VARCHAR(255) NULL,
  `email_personal` VARCHAR(255) NULL,
  PRIMARY KEY (`cod_empleado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `empleados_dlg_gestion` (
  `id_empleado` INT NULL,
  `f_fin` DATETIME NULL,
  `id_delegacion` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `empresas` (
  `id_empresa` INT NOT NULL AUTO_INCREMENT,
  `empresa` VARCHAR(255) NULL,
  `cod_empresa` VARCHAR(255) NULL,
  PRIMARY KEY (`id_empresa`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `excel_empleados_categoria_superior` (
  `id_empleado` INT NULL,
  `id_puesto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `excel_puestos_solvirel` (
  `id_puesto` INT NOT NULL AUTO_INCREMENT,
  `puesto` VARCHAR(255) NULL,
  PRIMARY KEY (`id_puesto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `festivos_convenio` (
  `fecha` DATETIME NULL,
  `id_centro_trabajo` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `fr_hist_puestos_empleado` (
  `id_empleado` INT NULL,
  `f_fin` DATETIME NULL,
  `id_puesto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `fr_puestos` (
  `id_puesto` INT NOT NULL AUTO_INCREMENT,
  `d_i` VARCHAR(255) NULL,
  PRIMARY KEY (`id_puesto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gestorDocumental_gestion_upload` (
  `id_gestordocumental` INT NOT NULL AUTO_INCREMENT,
  `id_tipo_fichero` INT NULL,
  `f_eliminar` DATETIME NULL,
  `documento` VARCHAR(255) NULL,
  `tabla_upload` VARCHAR(255) NULL,
  `id_ruta` INT NULL,
  PRIMARY KEY (`id_gestordocumental`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gestorDocumental_gestion_upload_campos` (
  `cod_campo` VARCHAR(255) NULL,
  `is_principal` TINYINT(1) NULL,
  `f_eliminar` DATETIME NULL,
  `id_gestordocumental` INT NULL,
  `is_visible_campo_requerido` TINYINT(1) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_acceso` (
  `id_acceso` INT NOT NULL AUTO_INCREMENT,
  `fecha_salida` DATETIME NULL,
  `usuario` VARCHAR(255) NULL,
  `fecha_acceso` DATETIME NULL,
  PRIMARY KEY (`id_acceso`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_calidad_laboratorios` (
  `id_laboratorio` INT NOT NULL AUTO_INCREMENT,
  `laboratorio` VARCHAR(255) NULL,
  `abreviatura` VARCHAR(255) NULL,
  PRIMARY KEY (`id_laboratorio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_calidad_material_base` (
  `id_material_base` INT NOT NULL AUTO_INCREMENT,
  `material_base` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `materialbase_aporte` VARCHAR(255) NULL,
  `f_number` VARCHAR(50) NULL,
  `p_number` VARCHAR(50) NULL,
  PRIMARY KEY (`id_material_base`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_calidad_material_base_coladas_tipo_asunto` (
  `colada` VARCHAR(255) NULL,
  `id_material_base` INT NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_calidad_wps` (
  `id_wps` INT NOT NULL AUTO_INCREMENT,
  `procedimiento` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `metal_aportacion_electrodo` VARCHAR(255) NULL,
  `metal_aportacion_varilla` VARCHAR(255) NULL,
  `wps_portugal` VARCHAR(255) NULL,
  `espesor1` DECIMAL(10,3) NULL,
  `espesor2` DECIMAL(10,3) NULL,
  `e_todos` TINYINT NOT NULL DEFAULT 0,
  `f_mod` DATETIME NULL,
  `e_mod` VARCHAR(50) NULL,
  PRIMARY KEY (`id_wps`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_calidad_wps_capacidad_plantilla` (
  `id_plantilla` INT NOT NULL AUTO_INCREMENT,
  `id_wps` INT NOT NULL,
  `proceso` VARCHAR(50) NULL,
  `tipo_aporte` VARCHAR(50) NULL,
  `tipo_limite_espesor` VARCHAR(20) NULL,
  `p_number` VARCHAR(50) NULL,
  `f_number` VARCHAR(50) NULL,
  `espesor_mm_min` DECIMAL(10,3) NULL,
  `espesor_mm_max` DECIMAL(10,3) NULL,
  `espesor_mm_exacto` DECIMAL(10,3) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(50) NULL,
  PRIMARY KEY (`id_plantilla`),
  KEY (`id_wps`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_codigo_repeticion` (
  `id_cod_repeticion` INT NOT NULL AUTO_INCREMENT,
  `cod_repeticion` VARCHAR(255) NULL,
  `cod_repeticion_siguiente` VARCHAR(255) NULL,
  PRIMARY KEY (`id_cod_repeticion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_diametros` (
  `id_diametro` INT NOT NULL AUTO_INCREMENT,
  `diametro_pulgadas` VARCHAR(50) NULL,
  `cod` VARCHAR(255) NULL,
  `diametro_centesimal` DOUBLE NULL,
  `placas` VARCHAR(255) NULL,
  PRIMARY KEY (`id_diametro`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_especificacion` (
  `id_especificacion` INT NOT NULL AUTO_INCREMENT,
  `especificacion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_especificacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_espesor_aislamiento` (
  `id_espesor_aislamiento` INT NOT NULL AUTO_INCREMENT,
  `espesor_aislamiento` VARCHAR(255) NULL,
  PRIMARY KEY (`id_espesor_aislamiento`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_hoja` (
  `id_hoja` INT NOT NULL AUTO_INCREMENT,
  `hoja` VARCHAR(255) NULL,
  PRIMARY KEY (`id_hoja`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_linea` (
  `id_linea` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `linea` VARCHAR(255) NULL,
  `id_especificacion` INT NULL,
  `id_asunto` INT NULL,
  `id_n_linea` INT NULL,
  `cod` VARCHAR(255) NULL,
  PRIMARY KEY (`id_linea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_linea_copy1` (
  `id_linea` INT NOT NULL AUTO_INCREMENT,
  `id_circ_fluido` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_n_linea` INT NULL,
  `id_especificacion` INT NULL,
  PRIMARY KEY (`id_linea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_material` (
  `id_material` INT NOT NULL AUTO_INCREMENT,
  `material` VARCHAR(255) NULL,
  `material_junta` VARCHAR(255) NULL,
  `cod` VARCHAR(255) NULL,
  `id_material_end` INT NULL,
  `id_grupo_tu` INT NULL,
  PRIMARY KEY (`id_material`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_materiales_end` (
  `id_materiales_porcentaje_end` INT NOT NULL AUTO_INCREMENT,
  `material` VARCHAR(255) NULL,
  PRIMARY KEY (`id_materiales_porcentaje_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_modulo` (
  `id_modulo` INT NOT NULL AUTO_INCREMENT,
  `modulo` VARCHAR(255) NULL,
  PRIMARY KEY (`id_modulo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_rating` (
  `id_rating` INT NOT NULL AUTO_INCREMENT,
  `rating` VARCHAR(255) NULL,
  PRIMARY KEY (`id_rating`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_repeticion_ensayos` (
  `id_repeticion` INT NOT NULL AUTO_INCREMENT,
  `fecha` DATETIME NULL,
  `id_union` INT NULL,
  `cod_repeticion` VARCHAR(255) NULL,
  `cod_repeticion_siguiente` VARCHAR(255) NULL,
  PRIMARY KEY (`id_repeticion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_schedule` (
  `id_schedule` INT NOT NULL AUTO_INCREMENT,
  `schedule` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `grosor_mm` VARCHAR(255) NULL,
  `id_grupo_tu` INT NULL,
  PRIMARY KEY (`id_schedule`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_servicio` (
  `id_servicio` INT NOT NULL AUTO_INCREMENT,
  `servicio` VARCHAR(255) NULL,
  PRIMARY KEY (`id_servicio`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_system` (
  `id_system` INT NOT NULL AUTO_INCREMENT,
  `system` VARCHAR(255) NULL,
  PRIMARY KEY (`id_system`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_tie_in` (
  `id_tie_in` INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id_tie_in`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_tipo_aislamiento` (
  `id_tipo_aislamiento_isometrico` INT NOT NULL AUTO_INCREMENT,
  `tipo_aislamiento` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_aislamiento_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_tipo_conexion_union` (
  `id_tipo_conexion_union` INT NOT NULL AUTO_INCREMENT,
  `tipo_conexion_union` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_conexion_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_tipo_union` (
  `id_tipo_union` INT NOT NULL AUTO_INCREMENT,
  `cuenta_soldadas` VARCHAR(255) NULL,
  `cuenta_soportes` VARCHAR(255) NULL,
  `tipo_union` VARCHAR(255) NULL,
  `id` INT NULL,
  `cod` VARCHAR(255) NULL,
  `id_grupo_tu` INT NULL,
  `cuenta_roscadas` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_unidad` (
  `id_unidad` INT NOT NULL AUTO_INCREMENT,
  `unidad` VARCHAR(255) NULL,
  PRIMARY KEY (`id_unidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_iso_union_critica` (
  `id_union_critica` INT NOT NULL AUTO_INCREMENT,
  `union_critica` VARCHAR(255) NULL,
  PRIMARY KEY (`id_union_critica`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_categorias_clientes` (
  `id_categoria_cliente` INT NOT NULL AUTO_INCREMENT,
  `categoria_cliente` VARCHAR(255) NULL,
  `tipo_m_obra` VARCHAR(255) NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_categoria_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_codigo_improductivo` (
  `id_cod_improductivo` INT NOT NULL AUTO_INCREMENT,
  `definicion` VARCHAR(255) NULL,
  `codigo_improd` VARCHAR(255) NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_cod_improductivo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_list_material_cliente` (
  `tipo_pieza` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `avance` DECIMAL(18,4) NULL,
  `id_material` INT NULL,
  `hash_caracteristica` VARCHAR(255) NULL,
  `id_diametro` INT NULL,
  `cod_material_cliente` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_schedule` INT NULL,
  `id_diametro_menor` INT NULL,
  `id_rating` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_cm_material_atributos` (
  `id_material` INT NOT NULL PRIMARY KEY,
  `familia` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_list_tipos_piezas` (
  `id_tipo_pieza` INT NOT NULL AUTO_INCREMENT,
  `tipo_pieza` VARCHAR(255) NULL,
  `nombre_wm` VARCHAR(255) NULL,
  `cod` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_pieza`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_preciario` (
  `id_preciario` INT NOT NULL AUTO_INCREMENT,
  `linea` VARCHAR(255) NULL,
  `descripcion` TEXT NULL,
  `id_asunto` INT NULL,
  `precio_unitario` DECIMAL(18,4) NULL,
  `unidad` VARCHAR(255) NULL,
  `subcapitulo` VARCHAR(255) NULL,
  `cantidad` INT NULL,
  `partida` VARCHAR(255) NULL,
  `descripcion_larga` TEXT NULL,
  `M_O_D` VARCHAR(255) NULL,
  `M_O_I` VARCHAR(255) NULL,
  PRIMARY KEY (`id_preciario`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_supervisores` (
  `id_supervisor` INT NOT NULL AUTO_INCREMENT,
  `cod_supervisor` VARCHAR(255) NULL,
  `supervisor` VARCHAR(255) NULL,
  PRIMARY KEY (`id_supervisor`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_tipo_hora` (
  `id_tipo_hora` INT NOT NULL AUTO_INCREMENT,
  `tipo_hora` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_hora`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_tipo_hora_cliente` (
  `id_tipo_hora_cliente` INT NOT NULL AUTO_INCREMENT,
  `tipo_hora_cliente` VARCHAR(255) NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_tipo_hora_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_prod_tipo_not` (
  `id_tipo_not` INT NOT NULL AUTO_INCREMENT,
  `tipo_not` VARCHAR(255) NULL,
  `id_cliente` INT NULL,
  PRIMARY KEY (`id_tipo_not`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_bridas_dinamometricas` (
  `id_dinamometrica` INT NOT NULL AUTO_INCREMENT,
  `cod_dinamometrica` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `rango_min` VARCHAR(255) NULL,
  `rango_max` VARCHAR(255) NULL,
  `f_calibracion` DATETIME NULL,
  `f_renovacion` DATETIME NULL,
  PRIMARY KEY (`id_dinamometrica`)
) ENGINE=InnoDB DEFAULT CHARSET=latin1 COLLATE=latin1_spanish_ci;

-- Catálogo del par de apriete por diámetro, rating y serie, con clave material o especificación
-- (BridasParAprieteConsultas.SqlJoinParAprieteUnion, alias pa).
CREATE TABLE IF NOT EXISTS `gstpr_wm_bridas_datos_par_apriete` (
  `id_par_apriete` INT NOT NULL AUTO_INCREMENT,
  `id_diametro` INT NULL,
  `id_rating` INT NULL,
  `id_serie` INT NULL,
  `id_material` INT NULL,
  `id_especificacion` INT NULL,
  `id_diametro_perno` INT NULL,
  `n_pernos` INT NULL,
  `largo_perno` VARCHAR(50) NULL,
  `par_30` VARCHAR(50) NULL,
  `par_70` VARCHAR(50) NULL,
  `par_100` VARCHAR(50) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_par_apriete`),
  KEY `ix_par_apriete_clave` (`id_diametro`, `id_rating`, `id_serie`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_bridas_series` (
  `id_serie` INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id_serie`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_bridas_tipos_juntas` (
  `id_tipo_junta` INT NOT NULL AUTO_INCREMENT,
  `nombre_corto` VARCHAR(255) NULL,
  `tipo_junta` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_junta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_button_acciones` (
  `id_elemento_general` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_caracteristicas` (
  `id_caracteristica` INT NOT NULL AUTO_INCREMENT,
  `id_tipo_caracteristica` INT NULL,
  `orden` INT NULL,
  `campo_nombre` VARCHAR(255) NULL,
  `campoid` VARCHAR(255) NULL,
  `cod_caracteristica` VARCHAR(255) NULL,
  `id_elemento_general` INT NULL,
  `cod` VARCHAR(255) NULL,
  `id_cuadro_herramienta` INT NULL,
  `tabla_caracteristica` VARCHAR(255) NULL,
  `filtro_especifico` VARCHAR(500) NULL,
  `order_by` VARCHAR(255) NULL,
  `filtro_asunto` TINYINT NULL,
  PRIMARY KEY (`id_caracteristica`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_certificados_coladas` (
  `id_certificado_colada` INT NOT NULL AUTO_INCREMENT,
  `cod_certificado_colada` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_certificado_colada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_circuitos` (
  `id_circuito` INT NOT NULL AUTO_INCREMENT,
  `cod_circuito` VARCHAR(255) NULL,
  `nomenclatura` VARCHAR(255) NULL,
  `id_circ_subsistema` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `n_uniones` INT NULL,
  `f_crear` DATETIME NULL,
  `cod` VARCHAR(255) NULL,
  `alias` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_circ_estado` INT NULL,
  `e_crear` VARCHAR(50) NULL,
  PRIMARY KEY (`id_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_circuitos_tipo_pruebas` (
  `id_prueba` INT NOT NULL AUTO_INCREMENT,
  `nombre_prueba` VARCHAR(255) NULL,
  `abreviatura` VARCHAR(255) NULL,
  PRIMARY KEY (`id_prueba`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_colada` (
  `id_colada` INT NOT NULL AUTO_INCREMENT,
  `cod_colada` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_certificado_colada` INT NULL,
  PRIMARY KEY (`id_colada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_coladas` (
  `id_colada` INT NOT NULL AUTO_INCREMENT,
  `cod_colada` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  PRIMARY KEY (`id_colada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_circuito_generales` (
  `id_circuito` INT NULL,
  `f_eliminar` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_coladas_genrales` (
  `id_datos_caracteristicas_colada` INT NOT NULL AUTO_INCREMENT,
  `id_colada` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_diametro` INT NULL,
  `id_material` INT NULL,
  `id_rating` INT NULL,
  `id_schedule` INT NULL,
  `id_tipo_pieza` INT NULL,
  PRIMARY KEY (`id_datos_caracteristicas_colada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_end_informe` (
  `id_datos_caracteristicas_end_informe` INT NOT NULL AUTO_INCREMENT,
  `valor` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_caracteristica` INT NULL,
  `id_end_informe` INT NULL,
  `id_valor` INT NULL,
  `cod_end_informe` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `fh_creacion` DATETIME NULL,
  `id_asunto` INT NULL,
  `id_empleado_creacion` INT NULL,
  `id_upload` INT NULL,
  `id_upload_informe` INT NULL,
  PRIMARY KEY (`id_datos_caracteristicas_end_informe`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_end_remesa` (
  `id_datos_caracteristicas_end_remesa` INT NOT NULL AUTO_INCREMENT,
  `id_end_remesa` INT NULL,
  `id_valor` INT NULL,
  `valor` VARCHAR(255) NULL,
  `id_caracteristica` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_caracteristicas_end_remesa`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_isometrico` (
  `id_datos_caracteristica_isometrico` INT NOT NULL AUTO_INCREMENT,
  `id_isometrico` INT NULL,
  `id_caracteristica` INT NULL,
  `valor` VARCHAR(255) NULL,
  `id_valor` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_caracteristica_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_isometrico_generales` (
  `id_datos_caracteristicas_isometrico` INT NOT NULL AUTO_INCREMENT,
  `linea` VARCHAR(255) NULL,
  `id_isometrico` INT NULL,
  `f_eliminar` DATETIME NULL,
  `diametro` VARCHAR(255) NULL,
  `categoria` VARCHAR(255) NULL,
  `especificacion` INT NULL,
  `hoja` VARCHAR(255) NULL,
  `modulo` VARCHAR(255) NULL,
  `servicio` VARCHAR(255) NULL,
  `System` VARCHAR(255) NULL,
  `unidad` VARCHAR(255) NULL,
  `material_isometrico` VARCHAR(255) NULL,
  `tipo_aislamiento` VARCHAR(255) NULL,
  `espesor_aislamiento` INT NULL,
  `ubicacion` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_datos_caracteristicas_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_tramo_generales` (
  `id_datos_caracteristicas_tramo` INT NOT NULL AUTO_INCREMENT,
  `id_tramo` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `posicion` INT NULL,
  `id_union_conexion` INT NULL,
  PRIMARY KEY (`id_datos_caracteristicas_tramo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_union` (
  `id_valor` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_caracteristica` INT NULL,
  `id_union` INT NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_union_bridada_generales` (
  `id_datos_caracteristicas_union_bridada` INT NOT NULL AUTO_INCREMENT,
  `par_apriete` VARCHAR(255) NULL,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_check_list_bridas` INT NULL,
  `id_serie` INT NULL,
  `id_tipo_junta` INT NULL,
  `dinamometrica` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `dist_bridas` VARCHAR(255) NULL,
  `metodo` VARCHAR(255) NULL,
  `observaciones` TEXT NULL,
  `verif_campo` VARCHAR(255) NULL,
  `grado_perno` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `alineacion` TINYINT NULL,
  `paralelismo` TINYINT NULL,
  `est_asiento_junta` TINYINT NULL,
  `limp_lubr` TINYINT NULL,
  `superf_contacto_tuerca` TINYINT NULL,
  PRIMARY KEY (`id_datos_caracteristicas_union_bridada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_union_configuracion` (
  `id_datos_configuracion_union` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `id_rating1` INT NULL,
  `id_rating2` INT NULL,
  `id_diametro1` INT NULL,
  `id_diametro2` INT NULL,
  `id_elemento1` INT NULL,
  `id_elemento2` INT NULL,
  `id_material_base` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_colada1` INT NULL,
  `id_colada2` INT NULL,
  `id_reduccion1` INT NULL,
  `id_material1` INT NULL,
  `origen_material1` VARCHAR(255) NULL,
  `id_reduccion2` INT NULL,
  `id_material2` INT NULL,
  `origen_material2` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_configuracion_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_caracteristicas_union_generales` (
  `id_datos_caracteristicas_union` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `tipo_union` VARCHAR(255) NULL,
  `cod_especificacion` VARCHAR(255) NULL,
  `diametro` VARCHAR(255) NULL,
  `schedule` VARCHAR(255) NULL,
  `material` VARCHAR(255) NULL,
  `rating` VARCHAR(255) NULL,
  `zona_trabajo` VARCHAR(255) NULL,
  `Preciario` VARCHAR(255) NULL,
  `hash_caracteristica` VARCHAR(255) NULL,
  `unidad_medida` VARCHAR(255) NULL,
  `peso` DECIMAL(18,4) NULL,
  `f_crear` DATETIME NULL,
  `tie_in` VARCHAR(255) NULL,
  `num_pernos` INT NULL,
  `union_critica` VARCHAR(255) NULL,
  `tipo_conexion` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `autorizacion_cambio` VARCHAR(255) NULL,
  `comb_sin_end` VARCHAR(255) NULL,
  `id_isometrico` INT NULL,
  `cuenta_soldadas` VARCHAR(255) NULL,
  `cuenta_roscadas` VARCHAR(255) NULL,
  `cuenta_soportes` VARCHAR(255) NULL,
  `ult_f_trabajo` VARCHAR(255) NULL,
  `fabricada` VARCHAR(255) NULL,
  `cod_union` VARCHAR(255) NULL,
  `batch_no_ep` VARCHAR(100) NULL,
  PRIMARY KEY (`id_datos_caracteristicas_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_estados_isometrico` (
  `id_estado_isometrico` INT NOT NULL AUTO_INCREMENT,
  `id_isometrico` INT NULL,
  `id_estado_activo` INT NULL,
  `id_estado_ensayo` INT NULL,
  `id_estado_fabricacion` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_estado_activo` DATETIME NULL,
  `f_estado_fabricacion` DATETIME NULL,
  `f_estado_ensayo` DATETIME NULL,
  `v_estado_ensayo` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_estado_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_estados_tramo` (
  `id_estado_tramo` INT NOT NULL AUTO_INCREMENT,
  `id_tramo` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_estado_activo` INT NULL,
  `id_estado_fabricacion` INT NULL,
  `id_estado_ensayo` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_estado_activo` DATETIME NULL,
  `f_estado_fabricacion` DATETIME NULL,
  `f_estado_ensayo` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_estado_tramo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_estados_union` (
  `id_estado_union` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_estado_ensayo` INT NULL,
  `id_estado_activo` INT NULL,
  `id_estado_fabricacion` INT NULL,
  `f_estado_fabricacion` DATETIME NULL,
  `id_unidad_equipo` INT NULL,
  `id_tipificado_tarea` INT NULL,
  `id_fase_aplicada` INT NULL,
  `peso` DECIMAL(18,4) NULL,
  `id_fase` INT NULL,
  `id_equipo` INT NULL,
  `f_estado_activo` DATETIME NULL,
  `f_estado_ensayo` DATETIME NULL,
  `v_estado_ensayo` DATETIME NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  PRIMARY KEY (`id_estado_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_prefabricacion_union` (
  `id_datos_prefabricacion_union` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_union` INT NULL,
  `soldador1` VARCHAR(255) NULL,
  `soldador2` VARCHAR(255) NULL,
  `montador1` VARCHAR(255) NULL,
  `montador2` VARCHAR(255) NULL,
  `id_orden_fabricacion` INT NULL,
  `hash` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_prefabricacion_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union` (
  `id_datos_produccion_union` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `soldador1` VARCHAR(255) NULL,
  `wps` VARCHAR(255) NULL,
  `fecha_soldado` DATETIME NULL,
  `mont_apriete1` VARCHAR(255) NULL,
  `fecha_apriete` DATETIME NULL,
  `fecha_armado` DATETIME NULL,
  `fecha_punteado` DATETIME NULL,
  `tubero1` VARCHAR(255) NULL,
  `punteado1` VARCHAR(255) NULL,
  `soldador2` VARCHAR(255) NULL,
  `is_armado_noche` TINYINT(1) NULL,
  `is_punteado_noche` TINYINT(1) NULL,
  `is_soldado_noche` TINYINT(1) NULL,
  `fecha_embridado` DATETIME NULL,
  `montador1` VARCHAR(255) NULL,
  `montador2` VARCHAR(255) NULL,
  `mont_apriete2` VARCHAR(255) NULL,
  `tubero2` VARCHAR(255) NULL,
  `punteado2` VARCHAR(255) NULL,
  `proceso_soldadura` VARCHAR(255) NULL,
  `cuenta` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `cuenta_cliente` VARCHAR(255) NULL,
  `f_corte` DATETIME NULL,
  `is_cortada` TINYINT(1) NULL,
  `motivo` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_datos_produccion_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union_1soldadores` (
  `id_datos_produccion_union_soldador` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `fecha_soldado` DATETIME NULL,
  `soldador1` VARCHAR(255) NULL,
  `rechazo` VARCHAR(255) NULL,
  `soldador2` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_produccion_union_soldador`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union_2montadores` (
  `id_datos_produccion_union_montador` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `fecha_armado` DATETIME NULL,
  `rechazo` VARCHAR(255) NULL,
  `tubero1` INT NULL,
  `tubero2` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_produccion_union_montador`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union_3m_aporte` (
  `id_datos_produccion_union_m_aporte` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_union` INT NULL,
  `material_aporte` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_produccion_union_m_aporte`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union_4wps` (
  `id_datos_produccion_union_wps` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_union` INT NULL,
  `wps` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_produccion_union_wps`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_produccion_union_6coladas` (
  `id_datos_produccion_union_coladas` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_union` INT NULL,
  `wps` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_datos_produccion_union_coladas`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_datos_uniones_cortadas` (
  `id_datos_union_cortada` INT NOT NULL AUTO_INCREMENT,
  `motivo` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `id_union` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_motivo_nueva_union` INT NULL,
  `is_nueva` TINYINT(1) NULL,
  `f_corte` DATETIME NULL,
  `cod_union` VARCHAR(255) NULL,
  `cuenta_cliente` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `id_isometrico` INT NULL,
  `is_cortada` TINYINT(1) NULL,
  `id_union_antes` INT NULL,
  `id_union_despues` INT NULL,
  `id_union_reemplazada` INT NULL,
  `id_cadena` INT NULL,
  `orden_snapshot` INT NULL,
  PRIMARY KEY (`id_datos_union_cortada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_elementos_generales` (
  `id_elemento_general` INT NOT NULL AUTO_INCREMENT,
  `tag_texto` VARCHAR(255) NULL,
  PRIMARY KEY (`id_elemento_general`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end` (
  `id_end` INT NOT NULL AUTO_INCREMENT,
  `cod_end` VARCHAR(255) NULL,
  `orden` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cod` VARCHAR(255) NULL,
  `agg` VARCHAR(255) NULL,
  `abreviatura` VARCHAR(255) NULL,
  `orden_wm` INT NULL,
  PRIMARY KEY (`id_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_informes` (
  `id_end_informe` INT NOT NULL AUTO_INCREMENT,
  `cod_end_informe` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  PRIMARY KEY (`id_end_informe`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_remesas` (
  `id_end_remesa` INT NOT NULL AUTO_INCREMENT,
  `cod_end_remesa` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `tecnica_rx` VARCHAR(255) NULL,
  `is_general` TINYINT(1) NULL,
  `uniones` VARCHAR(255) NULL,
  PRIMARY KEY (`id_end_remesa`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_requeridos` (
  `id_end_requerido` INT NOT NULL AUTO_INCREMENT,
  `id_union` INT NULL,
  `id_end` INT NULL,
  `f_eliminar` DATETIME NULL,
  `liberado` VARCHAR(255) NULL,
  `v_b_ok` DATETIME NULL,
  `n_a` DATETIME NULL,
  `cod_item` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `tecnica_rx` VARCHAR(255) NULL,
  `f_crear` DATETIME NULL,
  `etiqueta` VARCHAR(255) NULL,
  `cod_informe_lab` VARCHAR(255) NULL,
  `asunto` VARCHAR(255) NULL,
  `categoria` VARCHAR(255) NULL,
  `cod_circuito` VARCHAR(255) NULL,
  `cod_end_informe` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_informe` DATETIME NULL,
  `id_end_informe` INT NULL,
  `id_end_remesa` INT NULL,
  `id_end_requerido_r_i` INT NULL,
  `id_estado_ensayo` INT NULL,
  `id_estado_union` INT NULL,
  `id_hash_file` INT NULL,
  `id_laboratorio` INT NULL,
  `id_upload` INT NULL,
  `isos_en_nuevo_informe` TINYINT(1) NULL,
  `laboratorio` VARCHAR(255) NULL,
  `linea_completa` VARCHAR(255) NULL,
  `material` VARCHAR(255) NULL,
  `nombre_abreviado` VARCHAR(255) NULL,
  `nombre_file` VARCHAR(255) NULL,
  `plano` VARCHAR(255) NULL,
  `wps` VARCHAR(255) NULL,
  PRIMARY KEY (`id_end_requerido`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_requeridos_r_i` (
  `id_end_requerido_r_i` INT NOT NULL AUTO_INCREMENT,
  `id_end_informe` INT NULL,
  `id_end_remesa` INT NULL,
  `id_end_requerido` INT NULL,
  `f_eliminar` DATETIME NULL,
  `cerrado` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_motivo_rechazo` INT NULL,
  `f_crear` DATETIME NULL,
  `isometrico` TINYINT(1) NULL,
  `union_cod` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `id_inspector` INT NULL,
  `cod_end_informe` VARCHAR(255) NULL,
  `id_end_sector` INT NULL,
  `id_estado_activo` INT NULL,
  `resultado` TEXT NULL,
  `id_datos_produccion_union` INT NULL,
  PRIMARY KEY (`id_end_requerido_r_i`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_sectores` (
  `id_end_sector` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `id_end_requerido_r_i` INT NULL,
  `id_end_requerido` INT NULL,
  `resultado` TEXT NULL,
  `id_sector_rx` INT NULL,
  `cerrado` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_end_informe` INT NULL,
  PRIMARY KEY (`id_end_sector`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_end_ventanas` (
  `id_ventana_end` INT NOT NULL AUTO_INCREMENT,
  `ventana_end` VARCHAR(255) NULL,
  PRIMARY KEY (`id_ventana_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_estados_activos` (
  `id_estado_activo` INT NOT NULL AUTO_INCREMENT,
  `cod_estado_activo` VARCHAR(255) NULL,
  `bloqueo_estados_activos` VARCHAR(255) NULL,
  `bloqueo_estados_ensayos` VARCHAR(255) NULL,
  `bloqueo_estados_fabricacion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_estado_activo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_estados_ensayos` (
  `id_estado_ensayo` INT NOT NULL AUTO_INCREMENT,
  `cod_estado_ensayo` VARCHAR(255) NULL,
  `bloqueo_estados_activos` VARCHAR(255) NULL,
  `bloqueo_estados_ensayos` VARCHAR(255) NULL,
  `bloqueo_estados_fabricacion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_estado_ensayo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_estados_fabricacion` (
  `id_estado_fabricacion` INT NOT NULL AUTO_INCREMENT,
  `cod_estado_fabricacion` VARCHAR(255) NULL,
  `orden` INT NULL,
  `avance_produccion` DECIMAL(10,4) NULL,
  `bloqueo_estados_activos` VARCHAR(255) NULL,
  `bloqueo_estados_ensayos` VARCHAR(255) NULL,
  `bloqueo_estados_fabricacion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_estado_fabricacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_isometricos` (
  `id_isometrico` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  `cod_isometrico` VARCHAR(255) NULL,
  `hash_cod_isometrico` VARCHAR(64) NULL,
  `id_contrato_unidad` INT NULL,
  `cod` VARCHAR(255) NULL,
  `id_subasunto` INT NULL,
  `is_welding_book` TINYINT(1) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `total_filas` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_numero_pernos` (
  `id_n_pernos` INT NOT NULL AUTO_INCREMENT,
  `cod_n_pernos` VARCHAR(255) NULL,
  PRIMARY KEY (`id_n_pernos`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_ordenes_fabricacion` (
  `id_orden_fabricacion` INT NOT NULL AUTO_INCREMENT,
  `cod_orden_fabricacion` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_asunto` INT NULL,
  PRIMARY KEY (`id_orden_fabricacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_porcentajes_end` (
  `id_porcentaje_end` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `id_tipo_union` INT NULL,
  `id_tipoensayo` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `id_material_porcentaje_end` INT NULL,
  `porcentaje` DECIMAL(18,4) NULL,
  PRIMARY KEY (`id_porcentaje_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;
-- Porcentajes END genéricos del asunto (Ensayos.ValoresPorcentajeEnd: se leen cuando no hay porcentaje por tipo de unión y END).
CREATE TABLE IF NOT EXISTS `gstpr_wm_porcentajes_end_generico_asunto` (
  `id_porcentaje_end` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NULL,
  `id_material_porcentaje_end` INT NULL,
  `porcentaje` DECIMAL(18,4) NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_porcentaje_end`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_revision_isometrico` (
  `id_revision` INT NOT NULL AUTO_INCREMENT,
  `revision` VARCHAR(255) NULL,
  `id_isometrico` INT NULL,
  `f_eliminar` DATETIME NULL,
  `fecha_revision` DATETIME NULL,
  `revision_texto` VARCHAR(255) NULL,
  `observaciones` TEXT NULL,
  `plano` VARCHAR(255) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `hash_revision` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  PRIMARY KEY (`id_revision`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_revision_tramo` (
  `id_tramo` INT NULL,
  `revision` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `id_revision` INT NULL,
  `e_eliminar` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_sectores_rx` (
  `id_sector_rx` INT NOT NULL AUTO_INCREMENT,
  `cod_sector_rx` VARCHAR(255) NULL,
  `placas` VARCHAR(255) NULL,
  PRIMARY KEY (`id_sector_rx`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_tramos` (
  `id_tramo` INT NOT NULL AUTO_INCREMENT,
  `cod_tramo` VARCHAR(255) NULL,
  `f_eliminar` DATETIME NULL,
  `cod` VARCHAR(255) NULL,
  `id_circuito` INT NULL,
  `id_isometrico` INT NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `e_crear` VARCHAR(50) NULL,
  PRIMARY KEY (`id_tramo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_ubicacion` (
  `id_ubicacion` INT NOT NULL AUTO_INCREMENT,
  `cod_ubicacion` VARCHAR(255) NULL,
  `tipo_ubicacion` VARCHAR(255) NULL,
  `id` INT NULL,
  `cod` VARCHAR(255) NULL,
  `id_grupo_tu` INT NULL,
  PRIMARY KEY (`id_ubicacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_unidades_medida` (
  `id_unidad_media` INT NOT NULL AUTO_INCREMENT,
  `unidad_medida` VARCHAR(255) NULL,
  PRIMARY KEY (`id_unidad_media`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_uniones` (
  `id_union` INT NOT NULL AUTO_INCREMENT,
  `f_eliminar` DATETIME NULL,
  `id_isometrico` INT NULL,
  `f_anular` DATETIME NULL,
  `cod_union` VARCHAR(255) NULL,
  `id_tramo` INT NULL,
  `cod` VARCHAR(255) NULL,
  `id_circuito` INT NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  `circuito_override` VARCHAR(255) NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `is_welding_book` TINYINT(1) NULL,
  `tipo_union` VARCHAR(255) NULL,
  `cuenta` VARCHAR(255) NULL,
  `comb_sin_end` VARCHAR(255) NULL,
  `is_produccion` TINYINT(1) NULL,
  `is_nueva` TINYINT(1) NULL,
  PRIMARY KEY (`id_union`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `gstpr_wm_uniones_especificacion` (
  `id_especificacion` INT NOT NULL AUTO_INCREMENT,
  `cod_especificacion` VARCHAR(255) NULL,
  `calidad_perno` VARCHAR(255) NULL,
  `id_grupo_tu` INT NULL,
  `id_material` INT NULL,
  `is_tratamiento_termico` TINYINT(1) NULL,
  PRIMARY KEY (`id_especificacion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `historico_contratos` (
  `id_historico_contrato` INT NOT NULL AUTO_INCREMENT,
  `id_contrato` INT NULL,
  `d_i` VARCHAR(255) NULL,
  `f_baja` DATETIME NULL,
  `f_alta` DATETIME NULL,
  `cod_empleado` VARCHAR(64) NULL,
  `id_centro_cotizacion` INT NULL,
  `oficio_gestoria` VARCHAR(255) NULL,
  `categoria_gestoria` VARCHAR(255) NULL,
  `h` VARCHAR(255) NULL,
  PRIMARY KEY (`id_historico_contrato`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `historico_lineas_empleados` (
  `id_empleado` INT NULL,
  `f_fin` DATETIME NULL,
  `id_linea` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `historico_picajes` (
  `id_hist_picaje` INT NOT NULL AUTO_INCREMENT,
  `id_historico_contrato` INT NULL,
  `id_empleado` INT NULL,
  `revision` VARCHAR(255) NULL,
  `id_subasunto` INT NULL,
  `f_picaje` DATETIME NULL,
  `observaciones` TEXT NULL,
  `id_empleado_creacion` INT NULL,
  `fh_creacion_picaje` DATETIME NULL,
  `is_pdte_revisar` TINYINT(1) NULL,
  `origen_picaje` VARCHAR(255) NULL,
  `id_parte_hora` INT NULL,
  PRIMARY KEY (`id_hist_picaje`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `horas_convenio` (
  `hora_max` VARCHAR(255) NULL,
  `id_centro_trabajo` INT NULL,
  `id_tipo_dia` INT NULL,
  `tipo_agrupacion` VARCHAR(255) NULL,
  `f_ini` DATETIME NULL,
  `f_fin` DATETIME NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `inventario` (
  `idProducto` VARCHAR(255) NULL,
  `num_inv` INT NULL,
  `siglas_prev` VARCHAR(255) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `lineas_telefonicas` (
  `num_corto` INT NULL,
  `num_largo` INT NULL,
  `id_linea` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `partes_horas` (
  `id_parte_hora` INT NOT NULL AUTO_INCREMENT,
  `fh_parte_hora` DATETIME NULL,
  `id_empleado_parte` INT NULL,
  PRIMARY KEY (`id_parte_hora`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `permission_asunto` (
  `cod_empleado` VARCHAR(64) NULL,
  `id_asunto` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `permission_role` (
  `permission_id` INT NULL,
  `role_id` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `permission_user` (
  `permission_id` INT NULL,
  `user_id` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `permissions` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `slug` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `relacion_empleado_delegacion` (
  `id_delegacion` INT NULL,
  `cod_empleado` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `role_user` (
  `role_id` INT NULL,
  `user_id` INT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `roles` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `slug` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `rutas` (
  `id_ruta` INT NOT NULL AUTO_INCREMENT,
  `ruta` VARCHAR(255) NULL,
  PRIMARY KEY (`id_ruta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `subasuntos` (
  `id_subasunto` INT NOT NULL AUTO_INCREMENT,
  `subasunto` VARCHAR(255) NULL,
  `nombre_subasunto` VARCHAR(255) NULL,
  `id_asunto` INT NULL,
  `siglas_prev` VARCHAR(255) NULL,
  `siglas_post` VARCHAR(255) NULL,
  `is_incluye_plus_parada` TINYINT(1) NULL,
  PRIMARY KEY (`id_subasunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `tipos_ficheros` (
  `id_tipo_fichero` INT NOT NULL AUTO_INCREMENT,
  `tipo_fichero` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_fichero`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `tipos_hora_empleado_dia` (
  `observaciones` TEXT NULL,
  `cod_empleado` VARCHAR(64) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `tipos_horas` (
  `id_tipo_hora` INT NOT NULL AUTO_INCREMENT,
  `descripcion` TEXT NULL,
  `is_productiva` TINYINT(1) NULL,
  PRIMARY KEY (`id_tipo_hora`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `tipos_retribucion` (
  `id_tipo_retribucion` INT NOT NULL AUTO_INCREMENT,
  `cod_retribucion` VARCHAR(255) NULL,
  PRIMARY KEY (`id_tipo_retribucion`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `uploads` (
  `id_upload` INT NOT NULL AUTO_INCREMENT,
  `nombre_fichero` VARCHAR(255) NULL,
  `extension` VARCHAR(255) NULL,
  `fh_upload` DATETIME NULL,
  `tam_bytes` VARCHAR(255) NULL,
  `hash` VARCHAR(255) NULL,
  `id_empleado_upload` INT NULL,
  `id_estado` INT NULL,
  `id_tipo_fichero` INT NULL,
  PRIMARY KEY (`id_upload`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_check_list_bridas` (
  `id_upload_check_list` INT NOT NULL AUTO_INCREMENT,
  `id_check_list_bridas` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_check_list`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_circuitos_check_list_ddcc` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_circuitos_isometrico_ddcc` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_circuitos_listado_faltas` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_circuitos_p_id` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_circuitos_protocolo_pruebas` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_informes_laboratorio` (
  `id_upload_informe` INT NOT NULL AUTO_INCREMENT,
  `id_end_informe` INT NULL,
  `f_eliminar` DATETIME NULL,
  `id_upload` INT NULL,
  `id_empleado_creacion` VARCHAR(64) NULL,
  `fh_creacion` DATETIME NULL,
  PRIMARY KEY (`id_upload_informe`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_punto_llenado_venteo` (
  `id_upload_circuito` INT NOT NULL AUTO_INCREMENT,
  `id_circuito` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_eliminar` VARCHAR(64) NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_circuito`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

-- Certificados de colada subidos al gestor documental (tipo 98, Configurador_uniones)
CREATE TABLE IF NOT EXISTS `wm_uploads_certificados_coladas` (
  `id_upload_certificado_colada` INT NOT NULL AUTO_INCREMENT,
  `id_certificado_colada` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_certificado_colada`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `wm_uploads_revision_isometrico` (
  `id_upload_isometrico` INT NOT NULL AUTO_INCREMENT,
  `id_revision` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

-- Planos trameados de cada revisión subidos al gestor documental (tipo 90, «Ver trameado» de
-- Historial_revisiones_isometrico)
CREATE TABLE IF NOT EXISTS `wm_uploads_revision_isometrico_trameado` (
  `id_upload_isometrico` INT NOT NULL AUTO_INCREMENT,
  `id_revision` INT NULL,
  `id_upload` INT NULL,
  `f_eliminar` DATETIME NULL,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_upload_isometrico`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

-- Comunicaciones internas de «Mi actividad» (MiActividadChatConsultas)
CREATE TABLE IF NOT EXISTS `DodoM_chat_conversacion` (
  `id_conversacion` INT NOT NULL AUTO_INCREMENT,
  `id_asunto` INT NOT NULL,
  `titulo` VARCHAR(120) NULL,
  `es_grupo` TINYINT(1) NOT NULL DEFAULT 0,
  `e_crear` VARCHAR(64) NULL,
  `f_crear` DATETIME NULL,
  PRIMARY KEY (`id_conversacion`),
  KEY `ix_chat_conversacion_asunto` (`id_asunto`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_chat_participante` (
  `id_participante` INT NOT NULL AUTO_INCREMENT,
  `id_conversacion` INT NOT NULL,
  `cod_empleado` VARCHAR(64) NOT NULL,
  `f_crear` DATETIME NULL,
  `f_abandonar` DATETIME NULL,
  `id_ultimo_leido` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id_participante`),
  UNIQUE KEY `ux_chat_participante` (`id_conversacion`, `cod_empleado`),
  KEY `ix_chat_participante_empleado` (`cod_empleado`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;

CREATE TABLE IF NOT EXISTS `DodoM_chat_mensaje` (
  `id_mensaje` INT NOT NULL AUTO_INCREMENT,
  `id_conversacion` INT NOT NULL,
  `e_crear` VARCHAR(64) NOT NULL,
  `f_crear` DATETIME NULL,
  `texto` TEXT NULL,
  `referencia` VARCHAR(200) NULL,
  PRIMARY KEY (`id_mensaje`),
  KEY `ix_chat_mensaje_conversacion` (`id_conversacion`, `id_mensaje`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci;
