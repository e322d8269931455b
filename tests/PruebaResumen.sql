-- Una segunda empresa con el corte de RegistrarResumen vigente (ningun metodo web escribe el corte),
-- para que PruebaResumen no desactive el metodo a la empresa que usan las demas pruebas.
INSERT INTO maestro.empresa (idestado, ruc, nombrecomercial, razonsocial, idpais, clave)
SELECT 1, '20100066611', 'EMPRESA CON CORTE', 'EMPRESA CON CORTE S.A.C.', p.idpais, 'clave123'
FROM maestrogeneral.pais p WHERE p.codigo = 'PE'
ON CONFLICT (ruc) DO NOTHING;

INSERT INTO facturacion.corteresumendiario (idempresa, tipo, fechacorte)
SELECT e.idempresa, 'eReceptor_Web', '2000-01-01' FROM maestro.empresa e WHERE e.ruc = '20100066611'
ON CONFLICT (idempresa, tipo) DO NOTHING;

-- Una tercera empresa, sin corte, cuyo certificado (usuariocertificado) no esta en el almacen JKS: su
-- resumen no se puede firmar.
INSERT INTO maestro.empresa (idestado, ruc, nombrecomercial, razonsocial, idpais, clave, usuariocertificado, contrasenacertificado, contrasenarepositorio)
SELECT 1, '20100066612', 'EMPRESA SIN CERTIFICADO', 'EMPRESA SIN CERTIFICADO S.A.C.', e.idpais, 'clave123', 'sin-certificado',
       e.contrasenacertificado, e.contrasenarepositorio
FROM maestro.empresa e WHERE e.ruc = '20100066603'
ON CONFLICT (ruc) DO NOTHING;

INSERT INTO maestro.maestrosactivos (idempresa)
SELECT e.idempresa FROM maestro.empresa e WHERE e.ruc = '20100066612'
ON CONFLICT (idempresa) DO NOTHING;
