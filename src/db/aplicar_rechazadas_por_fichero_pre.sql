-- aplicar_rechazadas_por_fichero_pre.sql
-- Control cliente · Aplicar rechazadas (staging cliente), base de datos PRE.
-- Lo lanza LorneRel_ResumenImportacionForm (btnClienteAplicarRechazadas): el programa
-- sustituye la línea SET @id_asunto := ...; por el asunto abierto y muestra los resultsets.
-- Las uniones del asunto que el cliente ha rechazado en su fichero (motivo de rechazo
-- recibido en cliente_motivo_rechazo) quedan pendientes de envío con motivo RECHAZADA_CLIENTE.

SET @id_asunto := 0;

UPDATE DodoM_cliente_uniones_control c
SET c.estado_control = 'PENDIENTE_ENVIO',
    c.motivo_pendiente = 'RECHAZADA_CLIENTE'
WHERE c.id_asunto = @id_asunto
  AND NULLIF(TRIM(c.cliente_motivo_rechazo), '') IS NOT NULL
  AND IFNULL(c.motivo_pendiente, '') <> 'RECHAZADA_CLIENTE'
  AND IFNULL(c.estado_control, '') <> 'BLOQUEADA_NO_HOMOLOGADA';

SELECT ROW_COUNT() AS uniones_marcadas_rechazadas;

SELECT c.estado_control, c.motivo_pendiente, COUNT(*) AS uniones
FROM DodoM_cliente_uniones_control c
WHERE c.id_asunto = @id_asunto
GROUP BY c.estado_control, c.motivo_pendiente
ORDER BY c.estado_control, c.motivo_pendiente;
