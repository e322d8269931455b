-- Datos de PruebaEstadoComprobante (RegistrarOtorgamiento, ConsultarEstadoComprobante,
-- ConfirmarEstadoComprobante): dos facturas registradas de la empresa sembrada (serie F921,
-- reservada a esta prueba), sin otorgar, leer ni rechazar. Van aqui directamente en lugar de
-- registrarse por el metodo Registrar. Cargarlo de nuevo las deja como al principio.

INSERT INTO facturacion.comprobante (idempresa, tipocomprobante, serie, numero, fechaemision, ruc, razonsocial, idcomprobantecliente)
VALUES (1, '01', 'F921', '1', '2020-04-01', '20600000001', 'CLIENTE DE PRUEBA S.A.C.', 92101),
       (1, '01', 'F921', '2', '2020-04-01', '20600000001', 'CLIENTE DE PRUEBA S.A.C.', 92102)
ON CONFLICT (idempresa, tipocomprobante, serie, numero) DO UPDATE SET fechaotorgamiento = NULL;

DELETE FROM facturacion.comprobanteestado x USING facturacion.comprobante c
WHERE x.idcomprobante = c.idcomprobante AND c.idempresa = 1 AND c.serie = 'F921';
