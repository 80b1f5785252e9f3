-- JalnoVio: filas de catálogo que el código nombra y sin las que no funciona
-- (ningún dato propio de usuarios). Se carga después del esquema y las vistas.

-- Proveedor y dominio de autenticación (AuthRepository): LDAP local en
-- 127.0.0.1:389 sin SSL para los correos de jalnovio.local (base dc=jalnovio,dc=local).
INSERT INTO auth_proveedores (id_proveedor, nombre, tipo, timeout_segundos, ldap_host, ldap_port, ldap_ssl,
                              oidc_authority, oidc_client_id, oidc_tenant_id, activo)
VALUES (1, 'LDAP local', 'LDAP', 30, '127.0.0.1', 389, 0, NULL, NULL, NULL, 1);
INSERT INTO auth_dominios (id_dominio, dominio_norm, origen_usuario, id_proveedor, activo)
VALUES (1, 'jalnovio.local', 'INTERNO_ZIMBRA', 1, 1);

-- Permisos (slugs) que el código comprueba: acceso_jalnovio (login), acceso_form_*
-- (formularios y raíl), acceso_form_mando_consulta_N (Form_DodoMilenium.10), acceso_lornerel_*
-- y los de edición/validación/descarga que declaran los formularios.
INSERT INTO permissions (slug) VALUES
  ('acceso_externo_office365'),
  ('acceso_form_aprobarpartes'),
  ('acceso_form_cambiar_remesa'),
  ('acceso_form_casar_horas_ot'),
  ('acceso_form_certificacion_contrato'),
  ('acceso_form_certificacion_origen_2'),
  ('acceso_form_check_list_bridas'),
  ('acceso_form_clonar_isometrico'),
  ('acceso_form_configurador_dia_sch_mat'),
  ('acceso_form_configurador_uniones'),
  ('acceso_form_configurar_asunto'),
  ('acceso_form_configurar_ot'),
  ('acceso_form_configurar_porcentaje_end'),
  ('acceso_form_control_economico'),
  ('acceso_form_control_materiales'),
  ('acceso_form_cronograma'),
  ('acceso_form_datosempleados'),
  ('acceso_form_desglose_ejecutado'),
  ('acceso_form_desglose_tlp_datos'),
  ('acceso_form_desgloseproduccioninversiones'),
  ('acceso_form_end_informe'),
  ('acceso_form_end_remesa'),
  ('acceso_form_ensayos'),
  ('acceso_form_ensayos_liberados'),
  ('acceso_form_formato_tnp'),
  ('acceso_form_gestion_circuitos'),
  ('acceso_form_gestion_isometricos'),
  ('acceso_form_gestion_soportes'),
  ('acceso_form_gestion_tramos'),
  ('acceso_form_gestion_uniones'),
  ('acceso_form_historial_revisiones_isometrico'),
  ('acceso_form_homologacionsoldadoresform'),
  ('acceso_form_horasempleados'),
  ('acceso_form_importar_cliente_certif'),
  ('acceso_form_informe_visual_remesa'),
  ('acceso_form_lornerel_crear_uniones'),
  ('acceso_form_lornerel_encolar_informes'),
  ('acceso_form_lornerel_resumenimportacionform'),
  ('acceso_form_mando_consulta_1'),
  ('acceso_form_mando_consulta_10'),
  ('acceso_form_mando_consulta_11'),
  ('acceso_form_mando_consulta_12'),
  ('acceso_form_mando_consulta_13'),
  ('acceso_form_mando_consulta_2'),
  ('acceso_form_mando_consulta_3'),
  ('acceso_form_mando_consulta_4'),
  ('acceso_form_mando_consulta_5'),
  ('acceso_form_mando_consulta_6'),
  ('acceso_form_mando_consulta_7'),
  ('acceso_form_mando_consulta_8'),
  ('acceso_form_mando_consulta_9'),
  ('acceso_form_mandos_consultas'),
  ('acceso_form_mediciones'),
  ('acceso_form_mi_actividad'),
  ('acceso_form_nde_field'),
  ('acceso_form_panel_descargas'),
  ('acceso_form_porcentajeend_alcance'),
  ('acceso_form_porcentajeend_config_uniones'),
  ('acceso_form_porcentajeend_informeareas'),
  ('acceso_form_porcentajeend_marcaje'),
  ('acceso_form_produccion'),
  ('acceso_form_produccion_equipos'),
  ('acceso_form_rechazos_soldadores'),
  ('acceso_form_resultado_ot_por_contrato'),
  ('acceso_form_resumen_produccion'),
  ('acceso_form_resumence'),
  ('acceso_form_resumenot'),
  ('acceso_form_resumentnp'),
  ('acceso_form_revisar_parte_cliente'),
  ('acceso_form_telemetria_consulta'),
  ('acceso_form_trasmital_isometricos'),
  ('acceso_form_ultimo_dia'),
  ('acceso_form_uniones_incompletas'),
  ('acceso_form_visor'),
  ('acceso_jalnovio'),
  ('acceso_lornerel_autorizar_creacion_union'),
  ('acceso_lornerel_lanzar_nde100'),
  ('acceso_lornerel_sobrescribir_informe'),
  ('descargar_excel_porcentajeend_marcaje_detalle'),
  ('editar_especificacion_end'),
  ('revertir_rechazo_informe_end'),
  ('validar_especificacion_end');

-- Roles que el código nombra (PermissionSimulacion, admin y calidad_jefe en consultas).
INSERT INTO roles (slug, name) VALUES
  ('admin', 'Administrador'),
  ('Admin_Dodo', 'Administrador Dodo'),
  ('dodo_usuario', 'Usuario Dodo'),
  ('dodo_calidad_elevado', 'Calidad elevado'),
  ('calidad_jefe', 'Jefe de calidad'),
  ('dodo_tecnico', 'Técnico'),
  ('dodo_produccion_elevado', 'Producción elevado'),
  ('jefe_produccion', 'Jefe producción');

-- Tipos de END (gstpr_wm_end). Form_DodoMilenium.24 pivota una columna por cod_end y lee
-- por nombre Durezas, Ens_de_Fugas, ..., Visual; las radiografías (placas) son los id 3, 4 y 14;
-- InformeVisualRemesaConsultas busca 'VISUAL'.
INSERT INTO gstpr_wm_end (id_end, cod_end, orden) VALUES
  (1, 'Visual', 1),
  (2, 'LP_Final', 2),
  (3, 'Rx', 3),
  (4, 'RxATT', 4),
  (5, 'UT', 5),
  (6, 'PM', 6),
  (7, 'LP_Raiz', 7),
  (8, 'LP_Bisel', 8),
  (9, 'Durezas', 9),
  (10, 'PMI', 10),
  (11, 'Ferrita', 11),
  (12, 'Espesores', 12),
  (13, 'PWHT', 13),
  (14, 'RxDTT', 14),
  (15, 'LP_ATT', 15),
  (16, 'LP_DTT', 16),
  (17, 'Ens_de_Fugas', 17);

-- Características de remesa e informe END con id fijo (constantes Car* del código).
INSERT INTO gstpr_wm_caracteristicas (id_caracteristica, cod_caracteristica, orden) VALUES
  (85, 'Código remesa', 85),
  (86, 'Laboratorio remesa', 86),
  (87, 'Fecha remesa', 87),
  (88, 'Ventana END remesa', 88),
  (89, 'Código informe', 89),
  (90, 'Laboratorio informe', 90),
  (91, 'Fecha informe', 91),
  (92, 'Técnico remesa', 92),
  (93, 'END remesa', 93),
  (94, 'Ubicación FS remesa', 94);

-- Tablas del dataset del cronograma (Cronograma.vb): indice = posición del result set que devuelve
-- cf_cronograma_isometricos_continuidad[_punto_fijo]; cod_tabla da nombre a la tabla y al botón.
INSERT INTO DodoM_tablas_dataset (indice, cod_tabla, dataset_principal) VALUES
  (0, 'dt_parametros', 'cronograma'),
  (1, 'dt_isometricos', 'cronograma'),
  (2, 'dt_tramos', 'cronograma'),
  (3, 'dt_soportes', 'cronograma'),
  (4, 'dt_liberacion_isometricos', 'cronograma'),
  (5, 'dt_periodos', 'cronograma'),
  (6, 'dt_ejecucion_spools', 'cronograma'),
  (7, 'dt_ejecucion_soportes', 'cronograma'),
  (8, 'dt_ejecucion_isometricos', 'cronograma'),
  (9, 'dt_resumen_periodo', 'cronograma'),
  (10, 'dt_resumen_isometrico', 'cronograma'),
  (11, 'dt_pendientes_spools', 'cronograma'),
  (12, 'dt_pendientes_soportes', 'cronograma'),
  (13, 'dt_cronograma_horizontal', 'cronograma');

-- Tipos de fichero del importador de cliente LorneRel (importacion_datos_cliente: CodTipoFicheroWdump/Sdump/Fjdump);
-- el código resuelve id_tipo_fichero por cod_tipo_fichero.
INSERT INTO DodoM_import_tipos_fichero (id_tipo_fichero, cod_tipo_fichero) VALUES
  (1, 'WDUMP'),
  (2, 'SDUMP'),
  (3, 'FJDUMP');

-- Dimensiones de las reglas de % END (Configurar_Porcentaje_End, CargarCatalogoCriterios): las
-- 1-4 vienen activas por defecto; el SQL de listado y los joins los completa
-- CompletarMetadataCriterio por código. soldador y wps quedan ocultas y no son regla.
INSERT INTO DodoM_porcentaje_end_criterio (id_criterio, codigo, etiqueta, columna_regla, orden_default, obligatorio, visible_ui, es_regla) VALUES
  (1, 'especificacion', 'Especificación', 'id_especificacion', 1, 0, 1, 1),
  (2, 'tipo_union', 'Tipo unión', 'id_tipo_union', 2, 0, 1, 1),
  (3, 'ubicacion', 'Ubicación', 'id_ubicacion', 3, 0, 1, 1),
  (4, 'end', 'END', 'id_end', 4, 1, 1, 1),
  (5, 'soldador', 'Soldador', 'id_soldador', 5, 0, 0, 0),
  (6, 'wps', 'WPS', 'id_wps', 6, 0, 0, 0),
  (7, 'diametro', 'Diámetro', 'id_diametro', 7, 0, 1, 1),
  (8, 'material', 'Material', 'id_material', 8, 0, 1, 1);
