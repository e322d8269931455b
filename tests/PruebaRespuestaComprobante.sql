-- Respuesta de SUNAT para PruebaRespuestaComprobante. Ningun metodo web la escribe (llega de SUNAT
-- por el programa que envia los documentos): se deja en el ultimo seguimiento de un comprobante
-- registrado por Registrar (:serie, :numero) o de un resumen o una baja registrados por RegistrarResumen
-- o RegistrarComunicacionBaja (:resumen, su nombre sin ".xml"; serie y numero vacios) de la empresa sembrada.
--   :respuesta    0 aceptado, otro valor rechazado
--   :descripcion  la descripcion de la respuesta
--   :archivo      el archivo de la respuesta en hexadecimal (el CDR en zip, o el XML plano)
--   :errores      los motivos del rechazo separados por '|' ('' ninguno)
-- Cargarlo otra vez reemplaza la respuesta anterior.

SELECT max(s.idseguimiento) AS idseguimiento
FROM facturacion.seguimiento s
WHERE s.idempresa = 1
  AND ((s.tipo = 'CP' AND s.serie = :'serie' AND s.numero = :'numero')
       OR (s.tipo IN ('RC', 'RA') AND s.nombrearchivoxml = :'resumen' || '.xml'))
\gset

UPDATE facturacion.seguimiento
SET enviado = '1', fechaenvio = coalesce(fechaenvio, now()), respuesta = :respuesta,
    codigorespuesta = :'respuesta', descripcionrespuesta = :'descripcion',
    archivorespuesta = decode(:'archivo', 'hex'), fecharespuesta = now(), confirmado = false
WHERE idseguimiento = :idseguimiento;

DELETE FROM facturacion.seguimientoerror WHERE idseguimiento = :idseguimiento;

INSERT INTO facturacion.seguimientoerror (idseguimiento, codigo, descripcionerror)
SELECT :idseguimiento, split_part(e.error, ' ', 1), e.error
FROM regexp_split_to_table(:'errores', '\|') WITH ORDINALITY AS e (error, orden)
WHERE e.error <> ''
ORDER BY e.orden;
