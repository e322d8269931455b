-- Una empresa como la sembrada (con sus maestros activos, mapeos y equivalencias) que dibuja su
-- codigo de barras como QR (generacodigoqr), para PruebaInformacionComprobante. Se puede cargar
-- varias veces.
INSERT INTO maestro.empresa
SELECT (jsonb_populate_record(e, jsonb_build_object('idempresa', nextval(pg_get_serial_sequence('maestro.empresa', 'idempresa')),
                                                   'ruc', '20100066620', 'generacodigoqr', true))).*
FROM maestro.empresa e WHERE e.ruc = '20100066603'
ON CONFLICT (ruc) DO NOTHING;

INSERT INTO maestro.maestrosactivos
SELECT (jsonb_populate_record(m, jsonb_build_object('idempresa', q.idempresa))).*
FROM maestro.maestrosactivos m, maestro.empresa q WHERE m.idempresa = 1 AND q.ruc = '20100066620'
ON CONFLICT DO NOTHING;

INSERT INTO maestro.mapeo
SELECT (jsonb_populate_record(m, jsonb_build_object('idempresa', q.idempresa))).*
FROM maestro.mapeo m, maestro.empresa q WHERE m.idempresa = 1 AND q.ruc = '20100066620'
ON CONFLICT DO NOTHING;

INSERT INTO maestro.equivalencia (idempresa, maestro, equivalencia, codigo)
SELECT q.idempresa, v.maestro, v.equivalencia, v.codigo
FROM maestro.equivalencia v, maestro.empresa q WHERE v.idempresa = 1 AND q.ruc = '20100066620'
ON CONFLICT DO NOTHING;
