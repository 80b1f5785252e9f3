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
-- (formularios y raíl), acceso_form_mando_consulta_N (Form_DodoMilenium.MandosPendienteLorneRel), acceso_lornerel_*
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

-- Tipos de END (gstpr_wm_end). Form_DodoMilenium.InformeProyectoTotal pivota una columna por cod_end y lee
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
-- Abreviatura de cada END (la de Formatos_Excel.DescargaMto AbrevEndRemesa): NDE Field (NdeFieldConsultas) agrupa
-- los requeridos por ella con los tipos del fichero de LorneRel (RT, UT, MT, PT, PMI, FN, PWHT, HT).
UPDATE gstpr_wm_end SET abreviatura = CASE cod_end
  WHEN 'Visual' THEN 'VT' WHEN 'Rx' THEN 'RT' WHEN 'RxATT' THEN 'RT' WHEN 'RxDTT' THEN 'RT'
  WHEN 'PM' THEN 'MT' WHEN 'PMI' THEN 'PMI' WHEN 'UT' THEN 'UT' WHEN 'PWHT' THEN 'PWHT'
  WHEN 'Durezas' THEN 'HT' WHEN 'Ferrita' THEN 'FN' WHEN 'Ens_de_Fugas' THEN 'LT' WHEN 'Espesores' THEN 'UTT'
  ELSE 'PT' END
WHERE id_end BETWEEN 1 AND 17;
-- Orden de los grupos de columnas END del Welding Book (Ensayos ORDER BY orden_wm): el de la plantilla
-- weldingbook_limpio (AK:CO), que siguen WeldingBookRapido y los grupos que oculta Formatos_Excel.WeldingBookDosier; RxDTT (14) no lleva columnas.
UPDATE gstpr_wm_end SET orden_wm = FIELD(id_end, 1, 2, 3, 17, 4, 6, 11, 15, 16, 5, 8, 7, 9, 10, 13, 12, 14)
WHERE id_end BETWEEN 1 AND 17;

-- END que se suben a LorneRel (DodoM_lornerel_end_mapeo.flg_subible = 1): los que tienen columnas
-- de report en el WDUMP (FN, MT, RT, HT, PMI, UT, PT, PWHT), los que leen LorneRelColaSincronizacion
-- y LorneRel_ColaSubidaForm.
INSERT INTO DodoM_lornerel_end_mapeo (id_end, flg_subible) VALUES
  (11, 1), (6, 1), (3, 1), (9, 1), (10, 1), (5, 1), (2, 1), (13, 1);

-- Características de remesa e informe END con id fijo (constantes Car* del código). datos_end_remesa y
-- datos_end_informe devuelven el valor bajo cod_caracteristica, y End_Remesa/End_Informe/Ensayos leen
-- "Laboratorio", "Fecha_end", "Ventana" y "Fecha_informe".
INSERT INTO gstpr_wm_caracteristicas (id_caracteristica, cod_caracteristica, orden) VALUES
  (85, 'Código remesa', 85),
  (86, 'Laboratorio', 86),
  (87, 'Fecha_end', 87),
  (88, 'Ventana', 88),
  (89, 'Código informe', 89),
  (90, 'Laboratorio', 90),
  (91, 'Fecha_informe', 91),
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

-- Estados de fabricación que escribe el desglose de producción (guardar_produccion: fase 1 sin
-- producción, 2 armado, 3 punteado, 4 soldado, 5 corte, 10 embridado, 11 apriete) con su avance
-- de producción (Produccion_equipos, resumen de avances por tareas): cuentan las terminadas.
INSERT IGNORE INTO gstpr_wm_estados_fabricacion (id_estado_fabricacion, cod_estado_fabricacion, orden, avance_produccion) VALUES
  (1, 'SIN PRODUCCION', 1, 0), (2, 'ARMADO', 2, 0), (3, 'PUNTEADO', 3, 0), (4, 'SOLDADO', 4, 1),
  (5, 'CORTADO', 5, 0), (10, 'EMBRIDADO', 10, 1), (11, 'APRETADO', 11, 1);

-- Tipos de equipo con sitio fijo en la plantilla Resumen_parada (Formatos_Excel.ResumenProduccion, primera_fila
-- y fila_total; Resumen_Produccion junta 14 y 18).
INSERT IGNORE INTO DodoM_norravex_tipo_equipo (id_tipo_equipo, cod_tipo_equipo) VALUES
  (1, 'COLAS'), (2, 'CUERPO BAJO'), (3, 'EXTRADOS'), (4, 'RASPADOR'), (5, 'QM'), (6, 'PED'),
  (7, 'CALDERERIA'), (8, 'PESTANOS'), (9, 'MASILLADO'), (10, 'ENCOLADO'), (11, 'RESANADO'),
  (12, 'LIJADO'), (13, 'APAREJADO'), (14, 'PREPARACION SUPERFICIE'), (15, 'PINTURA'),
  (16, 'PULIDO INTERIOR CRISOL'), (17, 'VARIOS EXTRA LIMPIEZA'), (18, 'IMAGEN');

-- Características configurables de isométrico (id_elemento_general 1, Gestion_Isometricos) y de
-- unión (3, Gestion_Uniones): cod_caracteristica es la columna de
-- gstpr_wm_datos_caracteristicas_isometrico/union_generales que se escribe; los valores se eligen de
-- tabla_caracteristica (campoid, campo_nombre) o, con id_cuadro_herramienta 2, en un cuadro de
-- texto. 18 es el tipo de unión (id que nombra el código); la 4, la hoja, se añade al código del
-- isométrico en las listas por tarea.
INSERT IGNORE INTO gstpr_wm_caracteristicas (id_caracteristica, id_tipo_caracteristica, orden, cod_caracteristica, cod, id_elemento_general, id_cuadro_herramienta, tabla_caracteristica, campoid, campo_nombre, filtro_especifico, order_by, filtro_asunto) VALUES
  (1, 1, 1, 'linea', 'linea', 1, 5, 'gstpr_iso_linea', 'id_linea', 'linea', ' WHERE f_eliminar IS NULL', 'linea', 1),
  (2, 1, 2, 'diametro', 'diametro', 1, 5, 'gstpr_iso_diametros', 'id_diametro', 'diametro_pulgadas', '', 'diametro_centesimal', 0),
  (3, 1, 3, 'categoria', 'categoria', 1, 5, 'gstpr_prod_categorias_clientes', 'id_categoria_cliente', 'categoria_cliente', '', 'categoria_cliente', 0),
  (4, 1, 4, 'hoja', 'hoja', 1, 5, 'gstpr_iso_hoja', 'id_hoja', 'hoja', '', 'hoja', 0),
  (5, 1, 5, 'especificacion', 'especificacion', 1, 5, 'gstpr_iso_especificacion', 'id_especificacion', 'especificacion', '', 'especificacion', 0),
  (6, 1, 6, 'modulo', 'modulo', 1, 5, 'gstpr_iso_modulo', 'id_modulo', 'modulo', '', 'modulo', 0),
  (7, 1, 7, 'servicio', 'servicio', 1, 5, 'gstpr_iso_servicio', 'id_servicio', 'servicio', '', 'servicio', 0),
  (8, 1, 8, 'System', 'System', 1, 5, 'gstpr_iso_system', 'id_system', 'system', '', 'system', 0),
  (9, 1, 9, 'unidad', 'unidad', 1, 5, 'gstpr_iso_unidad', 'id_unidad', 'unidad', '', 'unidad', 0),
  (10, 1, 10, 'material_isometrico', 'material_isometrico', 1, 5, 'gstpr_iso_material', 'id_material', 'material', '', 'material', 0),
  (11, 1, 11, 'tipo_aislamiento', 'tipo_aislamiento', 1, 5, 'gstpr_iso_tipo_aislamiento', 'id_tipo_aislamiento_isometrico', 'tipo_aislamiento', '', 'tipo_aislamiento', 0),
  (12, 1, 12, 'espesor_aislamiento', 'espesor_aislamiento', 1, 5, 'gstpr_iso_espesor_aislamiento', 'id_espesor_aislamiento', 'espesor_aislamiento', '', 'espesor_aislamiento', 0),
  (13, 1, 13, 'ubicacion', 'ubicacion', 1, 5, 'gstpr_wm_ubicacion', 'id_ubicacion', 'cod_ubicacion', '', 'cod_ubicacion', 0),
  (14, 1, 14, 'diametro', 'diametro_union', 3, 5, 'gstpr_iso_diametros', 'id_diametro', 'diametro_pulgadas', '', 'diametro_centesimal', 0),
  (15, 1, 15, 'schedule', 'schedule', 3, 5, 'gstpr_iso_schedule', 'id_schedule', '`schedule`', ' WHERE f_eliminar IS NULL', 'grosor_mm', 0),
  (16, 1, 16, 'material', 'material', 3, 5, 'gstpr_iso_material', 'id_material', 'material', '', 'material', 0),
  (17, 1, 17, 'zona_trabajo', 'zona_trabajo', 3, 5, 'gstpr_wm_ubicacion', 'id_ubicacion', 'cod_ubicacion', '', 'cod_ubicacion', 0),
  (18, 1, 18, 'tipo_union', 'tipo_union', 3, 5, 'gstpr_iso_tipo_union', 'id_tipo_union', 'tipo_union', '', 'tipo_union', 0),
  (19, 1, 19, 'rating', 'rating', 3, 5, 'gstpr_iso_rating', 'id_rating', 'rating', '', 'rating', 0),
  (20, 1, 20, 'union_critica', 'union_critica', 3, 5, 'gstpr_iso_union_critica', 'id_union_critica', 'union_critica', '', 'union_critica', 0),
  (21, 1, 21, 'tipo_conexion', 'tipo_conexion', 3, 5, 'gstpr_iso_tipo_conexion_union', 'id_tipo_conexion_union', 'tipo_conexion_union', '', 'tipo_conexion_union', 0),
  (22, 1, 22, 'num_pernos', 'num_pernos', 3, 5, 'gstpr_wm_numero_pernos', 'id_n_pernos', 'cod_n_pernos', '', 'cod_n_pernos', 0),
  (23, 1, 23, 'unidad_medida', 'unidad_medida', 3, 5, 'gstpr_wm_unidades_medida', 'id_unidad_media', 'unidad_medida', '', 'unidad_medida', 0),
  (24, 1, 24, 'cod_especificacion', 'cod_especificacion', 3, 5, 'gstpr_wm_uniones_especificacion', 'id_especificacion', 'cod_especificacion', '', 'cod_especificacion', 0),
  (25, 1, 25, 'Preciario', 'Preciario', 3, 5, 'gstpr_prod_preciario', 'id_preciario', 'linea', '', 'linea', 1),
  (26, 3, 26, 'tie_in', 'tie_in', 3, 2, NULL, NULL, NULL, NULL, NULL, 0),
  (27, 3, 27, 'peso', 'peso', 3, 2, NULL, NULL, NULL, NULL, NULL, 0),
  (28, 3, 28, 'autorizacion_cambio', 'autorizacion_cambio', 3, 2, NULL, NULL, NULL, NULL, NULL, 0);

-- Gestor documental del plano de cada revisión de isométrico (tipo 49: Gestion_Isometricos,
-- Historial_revisiones_isometrico, Trasmital_isometricos), guardado en la carpeta SFTP isometricos.
INSERT INTO rutas (id_ruta, ruta) VALUES (49, 'isometricos');
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (49, 49, 'Plano isométrico (revisión)', 'wm_uploads_revision_isometrico', 49);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_revision', 1, 49, 1);

-- Gestor documental del plano trameado de cada revisión de isométrico (tipo 90: Historial_revisiones_isometrico
-- con «Ver trameado» marcado, al subir y al ver), guardado en la carpeta SFTP isometricos_trameados.
INSERT INTO rutas (id_ruta, ruta) VALUES (90, 'isometricos_trameados');
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (90, 90, 'Plano isométrico trameado (revisión)', 'wm_uploads_revision_isometrico_trameado', 90);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_revision', 1, 90, 1);

-- Carpeta SFTP fija (id_ruta 15) de los documentos de circuitos: Formatos_Word.InsertarPDFs busca en ella
-- los documentos del dosier clásico y DocumentoPlantillaXlsx, las plantillas del dosier.
INSERT INTO rutas (id_ruta, ruta) VALUES (15, 'circuitos');

-- Gestor documental de las plantillas del dosier (tipo 101, DocumentoPlantillaXlsx: subir la plantilla
-- y descargarla), en esa misma carpeta; el vínculo con la plantilla va en DodoM_uploads_plantilla_dosier.
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (101, 101, 'Plantilla dosier', 'DodoM_uploads_plantilla_dosier', 15);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_doc_plantilla', 1, 101, 1);

-- Etapas de spool con id fijo: 15 inicio de prefabricación (primer punteado), 19 uniones de campo
-- soldadas, 20 soldadas y con soportes (sp_tramo_recalc_etapas_zona_f, ResumenProyectoConsultas) y
-- 22–25 liberado para pintura/ENDs en taller/campo (SpoolLiberacionRecalc). Gestion_Tramos
-- muestra un botón de fecha por cada etapa is_spool.
INSERT IGNORE INTO DodoM_norravex_etapas_produccion (id_etapa_produccion, etapa_produccion, is_spool) VALUES
  (15, 'PREFABRICACION', 1), (19, 'SOLDADO', 1), (20, 'SOLDADO Y SOPORTES', 1),
  (22, 'LIB PINTURA TALLER', 1), (23, 'LIB ENDS TALLER', 1), (24, 'LIB PINTURA CAMPO', 1), (25, 'LIB ENDS CAMPO', 1);

-- Gestor documental de los certificados de colada (tipo 98, Configurador_uniones), carpeta SFTP
-- certificados_coladas.
INSERT INTO rutas (id_ruta, ruta) VALUES (98, 'certificados_coladas');
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (98, 98, 'Certificado de colada', 'wm_uploads_certificados_coladas', 98);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_certificado_colada', 1, 98, 1);

-- Materiales del porcentaje END (Ensayos.ValoresPorcentajeEnd y Ensayos.PanelRemesas): las columnas del pivote se llaman 'A/C', 'INOX' y 'ALEADO'
-- y guardar_porcentaje_de_end fija 1 = A/C, 2 = aleado, 3 = inox.
INSERT INTO gstpr_iso_materiales_end (id_materiales_porcentaje_end, material) VALUES
  (1, 'A/C'),
  (2, 'ALEADO'),
  (3, 'INOX');

-- Gestor documental de los informes END (End_Informe: tipo de fichero 70, subir y ver; el trasmital lee
-- los PDF llegados por correo del mismo tipo): tabla de vínculo, carpeta SFTP y campo principal.
INSERT INTO rutas (id_ruta, ruta) VALUES (70, 'informes_laboratorio');
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (70, 70, 'Informe laboratorio END', 'wm_uploads_informes_laboratorio', 70);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_end_informe', 1, 70, 1);

-- Tipos de fichero del importador de cliente LorneRel (importacion_datos_cliente: CodTipoFicheroWdump/Sdump/Fjdump);
-- el código resuelve id_tipo_fichero por cod_tipo_fichero.
INSERT INTO DodoM_import_tipos_fichero (id_tipo_fichero, cod_tipo_fichero) VALUES
  (1, 'WDUMP'),
  (2, 'SDUMP'),
  (3, 'FJDUMP');

-- Gestor documental del checklist de uniones bridadas (Check_list_bridas: tipo de fichero 66,
-- subir el documento firmado y verlo): tabla de vínculo, carpeta SFTP y campo principal.
INSERT INTO rutas (id_ruta, ruta) VALUES (66, 'check_list_bridas');
INSERT INTO gestorDocumental_gestion_upload (id_gestordocumental, id_tipo_fichero, documento, tabla_upload, id_ruta) VALUES
  (66, 66, 'Check list uniones bridadas', 'wm_uploads_check_list_bridas', 66);
INSERT INTO gestorDocumental_gestion_upload_campos (cod_campo, is_principal, id_gestordocumental, is_visible_campo_requerido) VALUES
  ('id_check_list_bridas', 1, 66, 1);

-- Hitos de producción de soportes (SoporteProduccion.IdFecha*: 1 necesidad … 5 soldado); sus
-- columnas en Gestion_Soportes siguen orden_tabla.
INSERT INTO DodoM_soportes_fechas (id_soporte_fechas, cod_soporte_fechas, orden_tabla) VALUES
  (1, 'Necesidad', 1), (2, 'Recibido', 2), (3, 'Enviado', 3), (4, 'Punteado', 4), (5, 'Soldado', 5);

-- Campos que HorasEmpleados sella al guardar (Funciones.recuperar_campos_de_tabla/casar_tabla_hashtable):
-- elemento 2 = horas del parte (DodoM_partes_horas_datos), 3 = parte (DodoM_partes_horas),
-- 4 = estado del parte (DodoM_estados_parte).
INSERT INTO DodoM_campos (cod_campo, is_campo, is_casar_tabla_hashtable, id_element) VALUES
  ('e_crear', 1, 1, 2), ('f_crear', 1, 1, 2),
  ('e_crear', 1, 1, 3), ('f_crear', 1, 1, 3),
  ('e_crear', 1, 1, 4), ('f_crear', 1, 1, 4);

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

-- Tipos de unión bridada que el código nombra por id fijo (tipo_union IN (10,13,31): bridas, DDCC "TB",
-- par de apriete); no cuentan como soldadas, soportes ni roscadas.
INSERT INTO gstpr_iso_tipo_union (id_tipo_union, tipo_union, cod, cuenta_soldadas, cuenta_soportes, cuenta_roscadas) VALUES
  (10, 'Bridada', 'B10', 0, 0, 0),
  (13, 'Bridada', 'B13', 0, 0, 0),
  (31, 'Bridada', 'B31', 0, 0, 0);
