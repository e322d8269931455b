-- Datos de PruebaRespuestas (RecepcionarRespuestas, RecepcionarRespuestaResumen): las respuestas de
-- SUNAT a dos comprobantes y a un resumen diario de la empresa sembrada, recibidas el 2020-02-14
-- (fecha reservada a esta prueba). Ningun metodo web escribe respuestas; los comprobantes y el
-- resumen van aqui directamente para no depender de otros trabajos. Se puede cargar varias veces.

DELETE FROM facturacion.seguimientoerror e USING facturacion.seguimiento s
WHERE e.idseguimiento = s.idseguimiento AND s.idempresa = 1 AND s.fecharespuesta::date = DATE '2020-02-14';
DELETE FROM facturacion.seguimiento s WHERE s.idempresa = 1 AND s.fecharespuesta::date = DATE '2020-02-14';

INSERT INTO facturacion.comprobante (idempresa, tipocomprobante, serie, numero, fechaemision, ruc, razonsocial, idcomprobantecliente)
VALUES (1, '01', 'F916', '1', '2020-02-13', '20600000001', 'CLIENTE DE PRUEBA S.A.C.', 91601),
       (1, '03', 'B916', '2', '2020-02-13', '44556677', 'CLIENTE DE PRUEBA', 91602)
ON CONFLICT (idempresa, tipocomprobante, serie, numero) DO NOTHING;

INSERT INTO facturacion.consolidado (idempresa, codigogenerado, fechageneracion, fechaemision, idconsolidadocliente, tipogeneracion)
SELECT 1, 'RC-20200213-916', '2020-02-13', '2020-02-13', '916', 'WS'
WHERE NOT EXISTS (SELECT 1 FROM facturacion.consolidado WHERE idempresa = 1 AND codigogenerado = 'RC-20200213-916');

WITH s AS (
    INSERT INTO facturacion.seguimiento (idempresa, idcomprobante, tipo, tipocomprobante, serie, numero, enviado,
                                         respuesta, descripcionrespuesta, fecharespuesta)
    SELECT 1, c.idcomprobante, 'CP', c.tipocomprobante, c.serie, c.numero, '1', v.respuesta, v.descripcion, v.fecha
    FROM (VALUES ('F916', 0, 'La Factura numero F916-1, ha sido aceptada', TIMESTAMP '2020-02-14 09:30:00'),
                 ('B916', 2017, 'La Boleta numero B916-2, ha sido rechazada', TIMESTAMP '2020-02-14 10:45:00'))
         AS v (serie, respuesta, descripcion, fecha)
    JOIN facturacion.comprobante c ON c.idempresa = 1 AND c.serie = v.serie
    RETURNING idseguimiento, serie)
INSERT INTO facturacion.seguimientoerror (idseguimiento, codigo, descripcionerror)
SELECT s.idseguimiento, e.codigo, e.descripcion
FROM s JOIN (VALUES ('F916', '4252', '4252 - El dato ingresado como atributo @listName es incorrecto'),
                    ('B916', '2017', '2017 - El numero de documento de identidad del receptor debe ser RUC'),
                    ('B916', '2800', '2800 - El dato ingresado en el tipo de documento de identidad del receptor no esta permitido'))
     AS e (serie, codigo, descripcion) ON e.serie = s.serie;

WITH s AS (
    INSERT INTO facturacion.seguimiento (idempresa, tipo, nombrearchivoxml, enviado, respuesta, descripcionrespuesta,
                                         fecharespuesta, idconsolidado)
    SELECT 1, 'RC', '20100066603-RC-20200213-916.xml', '1', 2282, 'El resumen RC-20200213-916 ha sido rechazado',
           TIMESTAMP '2020-02-14 11:15:00', k.idconsolidado
    FROM facturacion.consolidado k WHERE k.idempresa = 1 AND k.codigogenerado = 'RC-20200213-916'
    RETURNING idseguimiento)
INSERT INTO facturacion.seguimientoerror (idseguimiento, codigo, descripcionerror)
SELECT s.idseguimiento, '2282', '2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID' FROM s;
