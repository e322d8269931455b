-- Datos de PruebaObtener que ningun metodo web escribe, sobre una factura registrada por Registrar
-- (:serie, :numero) de la empresa sembrada:
--   con :pdf, su representacion impresa (la genera el programa de impresion): :nombre y el PDF en
--   hexadecimal;
--   con :descripcion, la respuesta de SUNAT que la acepta (llega por el programa que envia a SUNAT).
-- Cargarlo otra vez reemplaza lo anterior.

SELECT c.idcomprobante, facturacion.fn_consulta_seguimiento(c.idcomprobante) AS idseguimiento
FROM facturacion.comprobante c
WHERE c.idempresa = 1 AND c.tipocomprobante = '01' AND c.serie = :'serie' AND c.numero = :'numero'
\gset

\if :{?pdf}
INSERT INTO facturacion.comprobanterepresentacion (idcomprobante, nombrearchivo, archivorepresentacion)
VALUES (:idcomprobante, :'nombre', decode(:'pdf', 'hex'))
ON CONFLICT (idcomprobante) DO UPDATE SET nombrearchivo = EXCLUDED.nombrearchivo,
                                          archivorepresentacion = EXCLUDED.archivorepresentacion;
\endif

\if :{?descripcion}
UPDATE facturacion.seguimiento
SET enviado = '1', fechaenvio = coalesce(fechaenvio, now()), respuesta = 0, codigorespuesta = '0',
    descripcionrespuesta = :'descripcion', fecharespuesta = now()
WHERE idseguimiento = :idseguimiento;
\endif
