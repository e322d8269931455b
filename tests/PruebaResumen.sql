-- Una segunda empresa con el corte de RegistrarResumen vigente (ningun metodo web escribe el corte),
-- para que PruebaResumen no desactive el metodo a la empresa que usan las demas pruebas.
INSERT INTO maestro.empresa (idestado, ruc, nombrecomercial, razonsocial, idpais, clave)
SELECT 1, '20100066611', 'EMPRESA CON CORTE', 'EMPRESA CON CORTE S.A.C.', p.idpais, 'clave123'
FROM maestrogeneral.pais p WHERE p.codigo = 'PE'
ON CONFLICT (ruc) DO NOTHING;

INSERT INTO facturacion.corteresumendiario (idempresa, tipo, fechacorte)
SELECT e.idempresa, 'eReceptor_Web', '2000-01-01' FROM maestro.empresa e WHERE e.ruc = '20100066611'
ON CONFLICT (idempresa, tipo) DO NOTHING;
