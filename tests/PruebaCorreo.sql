-- Datos de PruebaCorreo: el correo que el programa de correos (no un metodo del servicio) envio para
-- la factura 01-:serie-:numero de la empresa de 02_seed.sql, ya registrada por el servicio
-- (enviado, estado 2). Devuelve el IdCorreo.
-- psql -At -v serie=F024 -v numero=12345678 -f tests/PruebaCorreo.sql
INSERT INTO correo.correo (idcomprobante, tipocorreo, de, para, asunto, estado, fecharegistro, fechaenvio)
SELECT c.idcomprobante, 'EMISION', 'facturacion@efact.pe', 'cliente@cliente.pe',
       'Factura electronica ' || c.serie || '-' || c.numero, 2, now(), now()
FROM facturacion.comprobante c
WHERE c.idempresa = 1 AND c.tipocomprobante = '01' AND c.serie = :'serie' AND c.numero = :'numero'
RETURNING idcorreo;
