-- Filas iniciales: configuracion, catalogos, una empresa activa con sus indicadores y equivalencias.

-----------------------------------------------------------------------------------------------
-- Configuracion (Seguridad.usp_Configuracion_lst 'ALL', 0 y Seguridad.uspMostrarConfiguracion).
-- Carpetas de esta maquina, las crea el script de arranque. Las rutas van sin separador final
-- (el codigo les agrega "\"), salvo ArchivoXSD, al que el codigo pega el nombre del .xsd.
-----------------------------------------------------------------------------------------------
INSERT INTO seguridad.configuracion (servicio, idempresa, codigoconfiguracion, valor, descripcion) VALUES
    ('ALL', 0, 'RutaRptaProcesado', '/var/tmp/efact/rptaprocesado', 'Carpeta de respuestas procesadas'),
    ('ALL', 0, 'RutaProcesaOk', '/var/tmp/efact/procesaok', 'Carpeta de trabajo de archivos procesados (y Mapeos)'),
    ('ALL', 0, 'RutaRepositorio', '/var/tmp/efact/repositorio/almacen.jks', 'Almacen JKS con el certificado de firma'),
    ('ALL', 0, 'RutaOutputXML', '/var/tmp/efact/xml', 'Carpeta donde se generan los XML'),
    ('ALL', 0, 'ArchivoXSD', '/var/tmp/efact/xsd/', 'Carpeta de los esquemas UBLPE-*.xsd'),
    ('ALL', 0, 'ReintentoRegistro', '3', 'Reintentos de registro del comunicado de baja'),
    ('ALL', 0, 'ValidadorXML', '0', 'Validador externo de XML (0 = no)'),
    ('ALL', 0, 'WSValidadorXML', 'http://127.0.0.1:8081/ServiceValidador1.asmx', 'URL del servicio WSValidador'),
    ('ALL', 0, 'RutaLog', '/var/tmp/efact/log', 'Carpeta de los archivos de log'),
    ('ALL', 0, 'RutaSoap', '/var/tmp/efact/soap', 'Carpeta de las tramas SOAP recibidas');

-----------------------------------------------------------------------------------------------
-- Catalogos
-----------------------------------------------------------------------------------------------
INSERT INTO maestrogeneral.pais (codigo, descripcion) VALUES
    ('PE', 'PERU'), ('US', 'ESTADOS UNIDOS'), ('CL', 'CHILE'), ('CO', 'COLOMBIA'),
    ('EC', 'ECUADOR'), ('BO', 'BOLIVIA'), ('BR', 'BRASIL'), ('AR', 'ARGENTINA'), ('ES', 'ESPAÑA');

INSERT INTO maestrogeneral.moneda (codigo, descripcion, simbolo) VALUES
    ('PEN', 'SOLES', 'S/'), ('USD', 'DOLARES AMERICANOS', 'US$'), ('EUR', 'EUROS', '€');

INSERT INTO maestrogeneral.tipocomprobante (codigo, descripcion) VALUES
    ('01', 'FACTURA'),
    ('03', 'BOLETA DE VENTA'),
    ('07', 'NOTA DE CREDITO'),
    ('08', 'NOTA DE DEBITO'),
    ('09', 'GUIA DE REMISION REMITENTE'),
    ('12', 'TICKET DE MAQUINA REGISTRADORA'),
    ('14', 'RECIBO POR SERVICIOS PUBLICOS'),
    ('20', 'COMPROBANTE DE RETENCION'),
    ('31', 'GUIA DE REMISION TRANSPORTISTA'),
    ('40', 'COMPROBANTE DE PERCEPCION'),
    ('56', 'COMPROBANTE DE PAGO SEAE');

INSERT INTO maestrogeneral.tipodocumentoidentidad (codigo, descripcion, estructura) VALUES
    ('0', 'DOC.TRIB.NO.DOM.SIN.RUC', '[A-Za-z0-9-]{1,15}'),
    ('1', 'DNI', '[0-9]{8}'),
    ('4', 'CARNET DE EXTRANJERIA', '[A-Za-z0-9]{1,12}'),
    ('6', 'RUC', '[0-9]{11}'),
    ('7', 'PASAPORTE', '[A-Za-z0-9]{1,12}'),
    ('A', 'CEDULA DIPLOMATICA DE IDENTIDAD', '[A-Za-z0-9]{1,15}'),
    ('B', 'DOC.IDENT.PAIS.RESIDENCIA-NO.D', '[A-Za-z0-9-]{1,15}'),
    ('C', 'TAX IDENTIFICATION NUMBER - TIN', '[A-Za-z0-9-]{1,15}'),
    ('D', 'IDENTIFICATION NUMBER - IN', '[A-Za-z0-9-]{1,15}'),
    ('E', 'TARJETA ANDINA DE MIGRACION', '[A-Za-z0-9-]{1,15}');

INSERT INTO maestrogeneral.unidadcomercial (codigo, descripcion) VALUES
    ('NIU', 'UNIDAD (BIENES)'), ('ZZ', 'UNIDAD (SERVICIOS)'), ('KGM', 'KILOGRAMO'),
    ('GRM', 'GRAMO'), ('TNE', 'TONELADA'), ('LTR', 'LITRO'), ('GLL', 'GALON'),
    ('MTR', 'METRO'), ('MTK', 'METRO CUADRADO'), ('MTQ', 'METRO CUBICO'), ('BX', 'CAJA'),
    ('DZN', 'DOCENA'), ('PK', 'PAQUETE'), ('SET', 'JUEGO'), ('MIL', 'MILLARES'), ('HUR', 'HORA'),
    ('DAY', 'DIA'), ('MON', 'MES');

INSERT INTO maestrogeneral.tipodocumentoreferencia (codigo, descripcion) VALUES
    ('01', 'FACTURA - EMITIDA PARA CORREGIR ERROR EN EL RUC'),
    ('02', 'FACTURA - EMITIDA POR ANTICIPOS'),
    ('03', 'BOLETA DE VENTA - EMITIDA POR ANTICIPOS'),
    ('04', 'TICKET DE SALIDA - ENAPU'),
    ('05', 'CODIGO SCOP'),
    ('99', 'OTROS');

INSERT INTO maestrogeneral.tipotributo (codigo, descripcion, codigoun) VALUES
    ('1000', 'IGV', 'VAT'), ('1016', 'IVAP', 'VAT'), ('2000', 'ISC', 'EXC'),
    ('7152', 'ICBPER', 'OTH'), ('9995', 'EXP', 'FRE'), ('9996', 'GRA', 'FRE'),
    ('9997', 'EXO', 'VAT'), ('9998', 'INA', 'FRE'), ('9999', 'OTROS', 'OTH');

INSERT INTO maestrogeneral.categoriatributo (codigo, descripcion) VALUES
    ('S', 'IGV - TASA ESTANDAR'), ('E', 'EXONERADO'), ('O', 'INAFECTO'),
    ('Z', 'TASA CERO (EXPORTACION)'), ('G', 'GRATUITO');

INSERT INTO maestrogeneral.tipoafectacionigv (codigo, descripcion) VALUES
    ('10', 'GRAVADO - OPERACION ONEROSA'),
    ('11', 'GRAVADO - RETIRO POR PREMIO'),
    ('12', 'GRAVADO - RETIRO POR DONACION'),
    ('13', 'GRAVADO - RETIRO'),
    ('14', 'GRAVADO - RETIRO POR PUBLICIDAD'),
    ('15', 'GRAVADO - BONIFICACIONES'),
    ('16', 'GRAVADO - RETIRO POR ENTREGA A TRABAJADORES'),
    ('17', 'GRAVADO - IVAP'),
    ('20', 'EXONERADO - OPERACION ONEROSA'),
    ('21', 'EXONERADO - TRANSFERENCIA GRATUITA'),
    ('30', 'INAFECTO - OPERACION ONEROSA'),
    ('31', 'INAFECTO - RETIRO POR BONIFICACION'),
    ('32', 'INAFECTO - RETIRO'),
    ('33', 'INAFECTO - RETIRO POR MUESTRAS MEDICAS'),
    ('34', 'INAFECTO - RETIRO POR CONVENIO COLECTIVO'),
    ('35', 'INAFECTO - RETIRO POR PREMIO'),
    ('36', 'INAFECTO - RETIRO POR PUBLICIDAD'),
    ('37', 'INAFECTO - TRANSFERENCIA GRATUITA'),
    ('40', 'EXPORTACION DE BIENES O SERVICIOS');

INSERT INTO maestrogeneral.tiposistemaisc (codigo, descripcion) VALUES
    ('01', 'SISTEMA AL VALOR'),
    ('02', 'APLICACION DEL MONTO FIJO'),
    ('03', 'SISTEMA DE PRECIOS DE VENTA AL PUBLICO');

INSERT INTO maestrogeneral.tipooperacion (codigo, descripcion) VALUES
    ('0101', 'VENTA INTERNA'),
    ('0112', 'VENTA INTERNA - SUSTENTA GASTOS DEDUCIBLES PERSONA NATURAL'),
    ('0113', 'VENTA INTERNA - NRUS'),
    ('0200', 'EXPORTACION DE BIENES'),
    ('0401', 'VENTAS NO DOMICILIADOS QUE NO CALIFICAN COMO EXPORTACION'),
    ('1001', 'OPERACION SUJETA A DETRACCION'),
    ('2001', 'OPERACION SUJETA A PERCEPCION');

-----------------------------------------------------------------------------------------------
-- Empresa emisora activa (idempresa 1).
-- usuariocertificado: alias del certificado en el almacen JKS (RutaRepositorio).
-- contrasenacertificado ('efactstore', clave de la llave) y contrasenarepositorio ('efactkey',
-- clave del almacen; SignatureBean las toma asi) cifradas con TripleDES como las descifra ValidationDocument.fstr_Desencriptar
-- (001); contrasenacasillaorigen es '' cifrado igual.
-- clave: la de Autenticacion.Clave ('clave123') para EstaAutenticado.
-- formatocorreo: una direccion simple (usuario@dominio.xx).
-----------------------------------------------------------------------------------------------
INSERT INTO maestro.empresa (
    idempresa, idestado, idusuario, ruc, nombrecomercial, razonsocial, codigotipodocumento,
    coddepartamento, codprovincia, coddistrito, departamento, provincia, distrito, urbanizacion, calle,
    idpais, usuariocertificado, contrasenacertificado, contrasenarepositorio, nombrecertificado,
    casillaorigen, contrasenacasillaorigen, casilladestino, clave, formatofecha, formatocorreo,
    activarnuevord, cantidadenvioresumen, habilitarcontingencia, generarresumendiario,
    m_registrarresumen, m_registrarcomunicacionbaja)
VALUES (
    1, 1, 1, '20100066603', 'EFACT DEMO', 'EMPRESA DEMOSTRACION EFACT S.A.C.', '6',
    '15', '1501', '150101', 'LIMA', 'LIMA', 'LIMA', 'CERCADO DE LIMA', 'AV. JIRON DE LA UNION 100',
    (SELECT idpais FROM maestrogeneral.pais WHERE codigo = 'PE'),
    'efact', 'MlWp7oVOYIE/afMEjFabj0JcWEHRgHml', 'MlWp7oVOYIED677MrXrZVkgPTG6Lidk3', '',
    '', 'NU0ZCq0+wzE=', '', 'clave123', 'yyyy-MM-dd HH:mm:ss', '^[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}$',
    true, 500, false, '1',
    true, true);

SELECT setval(pg_get_serial_sequence('maestro.empresa', 'idempresa'), (SELECT max(idempresa) FROM maestro.empresa));

-- Indicadores: activos los maestros que tienen procedimiento de traduccion (*_lst_Cod_xEq)
INSERT INTO maestro.maestrosactivos (
    idempresa, tipodocumento, moneda, unidadmedida, pais, motivodescuentocargo, tipotributo,
    tipodocumentoidentidad, tipoafectacionigv, tiposistemaisc, motivoemisionnotacredito,
    motivoemisionnotadebito, tipoimporteboletasventa, tipodocumentoreferencia, categoriatributos,
    tipooperacion)
VALUES (1, true, true, true, false, false, true, true, true, true, false, false, false, true, true, true);

INSERT INTO maestro.mapeo (idempresa, m_registrarsoapxml, m_registrarsoaprc, m_registrarsoapcb, evitarduplicado)
VALUES (1, true, true, true, true);

-- Equivalencias de la empresa: sus codigos son los del catalogo
INSERT INTO maestro.equivalencia (idempresa, maestro, equivalencia, codigo)
          SELECT 1, 'Moneda', codigo, codigo FROM maestrogeneral.moneda
UNION ALL SELECT 1, 'TipoComprobante', codigo, codigo FROM maestrogeneral.tipocomprobante
UNION ALL SELECT 1, 'TipoDocumentoIdentidad', codigo, codigo FROM maestrogeneral.tipodocumentoidentidad
UNION ALL SELECT 1, 'UnidadComercial', codigo, codigo FROM maestrogeneral.unidadcomercial
UNION ALL SELECT 1, 'TipoDocumentoReferencia', codigo, codigo FROM maestrogeneral.tipodocumentoreferencia
UNION ALL SELECT 1, 'TipoTributo', codigo, codigo FROM maestrogeneral.tipotributo
UNION ALL SELECT 1, 'CategoriaTributo', codigo, codigo FROM maestrogeneral.categoriatributo
UNION ALL SELECT 1, 'TipoAfectacionIgv', codigo, codigo FROM maestrogeneral.tipoafectacionigv
UNION ALL SELECT 1, 'TipoSistemaISC', codigo, codigo FROM maestrogeneral.tiposistemaisc
UNION ALL SELECT 1, 'TipoOperacion', codigo, codigo FROM maestrogeneral.tipooperacion;
