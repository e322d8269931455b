-- Respuesta de SUNAT que acepta una factura registrada por Registrar (:serie, :numero) de la
-- empresa sembrada, para PruebaEstadosComprobante: ningun metodo web la escribe (llega por el
-- programa que envia los documentos a SUNAT). :descripcion es la de la respuesta.

UPDATE facturacion.seguimiento s
SET enviado = '1', fechaenvio = coalesce(s.fechaenvio, now()), respuesta = 0, codigorespuesta = '0',
    descripcionrespuesta = :'descripcion', fecharespuesta = now()
WHERE s.idseguimiento = (SELECT max(t.idseguimiento) FROM facturacion.seguimiento t
                         WHERE t.idempresa = 1 AND t.tipo = 'CP' AND t.tipocomprobante = '01'
                           AND t.serie = :'serie' AND t.numero = :'numero');
