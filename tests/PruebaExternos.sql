-- Datos de PruebaExternos (ConsultarComprobantesExternos): dos comprobantes que proveedores
-- emitieron a la empresa sembrada, recibidos el 2020-03-10 (fecha reservada a esta prueba).
-- Ningun metodo web registra comprobantes de proveedores. Se puede cargar varias veces.

INSERT INTO facturacionproveedor.comprobante (idempresa, nrodocumento, razonsocial, tipocomprobante, serie, numero,
                                              fechaemision, fechaobtencion)
VALUES (1, '20500000011', 'PROVEEDOR UNO S.A.', '01', 'F101', '345', '2020-03-09', '2020-03-10 08:00:00'),
       (1, '20500000022', 'PROVEEDOR DOS S.A.', '03', 'B202', '78', '2020-03-09', '2020-03-10 16:20:00')
ON CONFLICT (idempresa, nrodocumento, tipocomprobante, serie, numero) DO NOTHING;
