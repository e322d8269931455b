-- Comprobantes registrados que anula PruebaComunicacionBaja (lo que dejaria el registro de
-- Registrar): dos facturas F001 y una boleta B001 de la empresa 1, emitidas el 2031-04-01.
INSERT INTO facturacion.comprobante (idempresa, tipocomprobante, serie, numero, fechaemision, ruc, razonsocial,
                                     tipodocumentoidentidad, moneda, importetotal)
VALUES (1, '01', 'F001', '00000901', '2031-04-01', '20600000001', 'CLIENTE DE PRUEBA S.A.C.', '6', 'PEN', 118.00),
       (1, '01', 'F001', '00000902', '2031-04-01', '20600000001', 'CLIENTE DE PRUEBA S.A.C.', '6', 'PEN', 236.00),
       (1, '03', 'B001', '00000901', '2031-04-01', '10000001', 'CLIENTE BOLETA', '1', 'PEN', 59.00)
ON CONFLICT (idempresa, tipocomprobante, serie, numero) DO NOTHING;
