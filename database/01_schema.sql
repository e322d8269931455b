-- Esquema de la base efacturacion (PostgreSQL), en lugar de la base SQL Server que nombra el codigo.
-- Los procedimientos [Esquema].[usp_X] son funciones esquema.usp_x (ver 10_comun.sql).
-- Nombres de tabla y columna en minusculas, cercanos a los nombres de columna del propio codigo.

CREATE SCHEMA IF NOT EXISTS seguridad;
CREATE SCHEMA IF NOT EXISTS maestro;
CREATE SCHEMA IF NOT EXISTS maestrogeneral;
CREATE SCHEMA IF NOT EXISTS facturacion;
CREATE SCHEMA IF NOT EXISTS facturacionproveedor;
CREATE SCHEMA IF NOT EXISTS correo;

-----------------------------------------------------------------------------------------------
-- Catalogos generales (SUNAT)
-----------------------------------------------------------------------------------------------

CREATE TABLE maestrogeneral.pais (
    idpais          serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL
);

-- Catalogo 02: monedas
CREATE TABLE maestrogeneral.moneda (
    idmoneda        serial PRIMARY KEY,
    codigo          varchar(3)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL,
    simbolo         varchar(5)   NOT NULL DEFAULT ''
);

-- Catalogo 01: tipos de comprobante
CREATE TABLE maestrogeneral.tipocomprobante (
    idtipocomprobante serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL
);

-- Catalogo 06: tipos de documento de identidad; estructura es la expresion regular que el
-- valor completo debe cumplir (ValidationDocument.ValidarDatosEstructura)
CREATE TABLE maestrogeneral.tipodocumentoidentidad (
    idtipodocumentoidentidad serial PRIMARY KEY,
    codigo          varchar(1)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL,
    estructura      varchar(200) NOT NULL
);

-- Catalogo 03: unidades de medida comercial
CREATE TABLE maestrogeneral.unidadcomercial (
    idunidadcomercial serial PRIMARY KEY,
    codigo          varchar(5)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL
);

-- Catalogo 12: documentos relacionados
CREATE TABLE maestrogeneral.tipodocumentoreferencia (
    idtipodocumentoreferencia serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(200) NOT NULL
);

-- Catalogo 05: tributos; descripcion es el nombre (IGV, ISC...), codigoun el codigo internacional
CREATE TABLE maestrogeneral.tipotributo (
    idtipotributo   serial PRIMARY KEY,
    codigo          varchar(4)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL,
    codigoun        varchar(3)   NOT NULL
);

-- Categoria de tributo (UN/ECE 5305)
CREATE TABLE maestrogeneral.categoriatributo (
    idcategoriatributo serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(100) NOT NULL
);

-- Catalogo 07: tipos de afectacion del IGV
CREATE TABLE maestrogeneral.tipoafectacionigv (
    idtipoafectacionigv serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(200) NOT NULL
);

-- Catalogo 08: sistemas de calculo del ISC
CREATE TABLE maestrogeneral.tiposistemaisc (
    idtiposistemaisc serial PRIMARY KEY,
    codigo          varchar(2)   NOT NULL UNIQUE,
    descripcion     varchar(200) NOT NULL
);

-- Catalogo 51: tipos de operacion
CREATE TABLE maestrogeneral.tipooperacion (
    idtipooperacion serial PRIMARY KEY,
    codigo          varchar(4)   NOT NULL UNIQUE,
    descripcion     varchar(200) NOT NULL
);

-----------------------------------------------------------------------------------------------
-- Empresa emisora
-----------------------------------------------------------------------------------------------

-- idestado: 1 activa, 2 deshabilitada (el Estado de usp_Comprobante_lst_MaestrosActivos_xEmpresa).
-- contrasenacertificado, contrasenarepositorio y contrasenacasillaorigen se guardan cifradas
-- (TripleDES, Base64), como las descifran los que leen la fila.
-- clave: la clave que LNModuloGeneral.EstaAutenticado compara con Autenticacion.Clave.
-- nombrecertificado: FriendlyName del certificado para la firma nativa ('' = firma con el JKS).
-- formatocorreo: expresion regular de cada direccion de correo de la empresa ('' = sin validar).
-- generacodigoqr: el codigo de barras de la empresa se dibuja como QR (true) o como PDF417 (false).
CREATE TABLE maestro.empresa (
    idempresa           serial PRIMARY KEY,
    idestado            integer      NOT NULL DEFAULT 1,
    idusuario           integer      NOT NULL DEFAULT 0,
    ruc                 varchar(11)  NOT NULL UNIQUE,
    nombrecomercial     varchar(200) NOT NULL DEFAULT '',
    razonsocial         varchar(200) NOT NULL DEFAULT '',
    codigotipodocumento varchar(1)   NOT NULL DEFAULT '6',
    coddepartamento     varchar(2)   NOT NULL DEFAULT '',
    codprovincia        varchar(4)   NOT NULL DEFAULT '',
    coddistrito         varchar(6)   NOT NULL DEFAULT '',
    departamento        varchar(100) NOT NULL DEFAULT '',
    provincia           varchar(100) NOT NULL DEFAULT '',
    distrito            varchar(100) NOT NULL DEFAULT '',
    urbanizacion        varchar(100) NOT NULL DEFAULT '',
    calle               varchar(200) NOT NULL DEFAULT '',
    idpais              integer      NOT NULL REFERENCES maestrogeneral.pais (idpais),
    usuariocertificado  varchar(100) NOT NULL DEFAULT '',
    contrasenacertificado varchar(200) NOT NULL DEFAULT '',
    contrasenarepositorio varchar(200) NOT NULL DEFAULT '',
    nombrecertificado   varchar(200) NOT NULL DEFAULT '',
    casillaorigen       varchar(200) NOT NULL DEFAULT '',
    contrasenacasillaorigen varchar(200) NOT NULL DEFAULT '',
    casilladestino      varchar(200) NOT NULL DEFAULT '',
    clave               varchar(100) NOT NULL DEFAULT '',
    formatofecha        varchar(50)  NOT NULL DEFAULT 'yyyy-MM-dd HH:mm:ss',
    formatocorreo       varchar(500) NOT NULL DEFAULT '',
    generacodigoqr      boolean      NOT NULL DEFAULT false,
    activarnuevord      boolean      NOT NULL DEFAULT false,
    cantidadenvioresumen integer     NOT NULL DEFAULT 0,
    habilitarcontingencia boolean    NOT NULL DEFAULT false,
    generarresumendiario varchar(10) NOT NULL DEFAULT '',
    m_registrarresumen  boolean      NOT NULL DEFAULT false,
    m_registrarcomunicacionbaja boolean NOT NULL DEFAULT false,
    fecharegistro       timestamp    NOT NULL DEFAULT now()
);

-- Maestros activos por empresa (Tables(0) de usp_Comprobante_lst_MaestrosActivos_xEmpresa):
-- cada indicador dice si la empresa envia sus propios codigos de ese maestro, que se traducen por
-- maestro.equivalencia.
CREATE TABLE maestro.maestrosactivos (
    idempresa               integer PRIMARY KEY REFERENCES maestro.empresa (idempresa),
    tipodocumento           boolean NOT NULL DEFAULT false,
    moneda                  boolean NOT NULL DEFAULT false,
    unidadmedida            boolean NOT NULL DEFAULT false,
    pais                    boolean NOT NULL DEFAULT false,
    motivodescuentocargo    boolean NOT NULL DEFAULT false,
    tipotributo             boolean NOT NULL DEFAULT false,
    tipodocumentoidentidad  boolean NOT NULL DEFAULT false,
    tipoafectacionigv       boolean NOT NULL DEFAULT false,
    tiposistemaisc          boolean NOT NULL DEFAULT false,
    motivoemisionnotacredito boolean NOT NULL DEFAULT false,
    motivoemisionnotadebito boolean NOT NULL DEFAULT false,
    tipoimporteboletasventa boolean NOT NULL DEFAULT false,
    tipodocumentoreferencia boolean NOT NULL DEFAULT false,
    categoriatributos       boolean NOT NULL DEFAULT false,
    tipooperacion           boolean NOT NULL DEFAULT false
);

-- Indicadores de mapeo por empresa (Maestro.uspVerificacionMapeos)
CREATE TABLE maestro.mapeo (
    idempresa           integer PRIMARY KEY REFERENCES maestro.empresa (idempresa),
    m_registrarsoapxml  boolean NOT NULL DEFAULT false,
    m_registrarsoaprc   boolean NOT NULL DEFAULT false,
    m_registrarsoapcb   boolean NOT NULL DEFAULT false,
    evitarduplicado     boolean NOT NULL DEFAULT false
);

-- Equivalencias por empresa: el codigo propio de la empresa (equivalencia) para un maestro
-- ('Moneda', 'TipoComprobante', 'TipoDocumentoIdentidad', 'UnidadComercial',
-- 'TipoDocumentoReferencia', 'TipoTributo', 'CategoriaTributo', 'TipoAfectacionIgv',
-- 'TipoSistemaISC', 'TipoOperacion') y el codigo del catalogo al que corresponde.
CREATE TABLE maestro.equivalencia (
    idequivalencia  serial PRIMARY KEY,
    idempresa       integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    maestro         varchar(50) NOT NULL,
    equivalencia    varchar(20) NOT NULL,
    codigo          varchar(5)  NOT NULL,
    UNIQUE (idempresa, maestro, equivalencia)
);

-----------------------------------------------------------------------------------------------
-- Configuracion y bloqueo temporal
-----------------------------------------------------------------------------------------------

-- Filas de Seguridad.usp_Configuracion_lst (servicio 'ALL', idempresa 0: para todos) y de
-- Seguridad.uspMostrarConfiguracion.
CREATE TABLE seguridad.configuracion (
    idconfiguracion     serial PRIMARY KEY,
    servicio            varchar(50)  NOT NULL DEFAULT 'ALL',
    idempresa           integer      NOT NULL DEFAULT 0,
    codigoconfiguracion varchar(50)  NOT NULL,
    valor               varchar(500),
    descripcion         varchar(200) NOT NULL DEFAULT '',
    UNIQUE (servicio, idempresa, codigoconfiguracion)
);

-- Comprobantes en proceso de registro (EvitarDuplicado)
CREATE TABLE seguridad.comprobantetemporal (
    ruc             varchar(20) NOT NULL,
    tipocomprobante varchar(50) NOT NULL,
    serie           varchar(20) NOT NULL,
    numero          varchar(20) NOT NULL,
    fecharegistro   timestamp   NOT NULL DEFAULT now(),
    PRIMARY KEY (ruc, tipocomprobante, serie, numero)
);

-----------------------------------------------------------------------------------------------
-- Comprobantes registrados (lo que escribe el registro: usp_Comprobante_regCab/regDet_A/B/C)
-----------------------------------------------------------------------------------------------

-- Clientes (receptores) de cada empresa (Facturacion.usp_Cliente_lstWeb: IdCliente, Contacto)
CREATE TABLE facturacion.cliente (
    idcliente           serial PRIMARY KEY,
    idempresa           integer      NOT NULL REFERENCES maestro.empresa (idempresa),
    ruc                 varchar(15)  NOT NULL,
    tipodocumentoidentidad varchar(1) NOT NULL DEFAULT '',
    razonsocial         varchar(500) NOT NULL DEFAULT '',
    direccion           varchar(200) NOT NULL DEFAULT '',
    correoelectronico   varchar(100) NOT NULL DEFAULT '',
    contacto            integer      NOT NULL DEFAULT 0,
    anulacionautomatica boolean      NOT NULL DEFAULT false,
    UNIQUE (idempresa, ruc)
);

-- Cabecera: una columna por parametro de usp_Comprobante_regCab (ruc, razonsocial,
-- tipodocumentoidentidad y direccioncliente son los del cliente).
-- estado: 1 registrado (los estados siguientes los fijan los trabajos que los usan).
CREATE TABLE facturacion.comprobante (
    idcomprobante       serial PRIMARY KEY,
    idempresa           integer      NOT NULL REFERENCES maestro.empresa (idempresa),
    tipocomprobante     varchar(2)   NOT NULL,
    serie               varchar(6)   NOT NULL,
    numero              varchar(20)  NOT NULL,
    fechaemision        timestamp,
    ruc                 varchar(15),
    razonsocial         varchar(500),
    tipodocumentoidentidad varchar(50),
    direccioncliente    varchar(200),
    moneda              varchar(50),
    descuentoglobal     numeric(18,2) NOT NULL DEFAULT 0,
    totalcargo          numeric(18,2) NOT NULL DEFAULT 0,
    importetotal        numeric(18,2) NOT NULL DEFAULT 0,
    totalimpuesto       numeric(18,2) NOT NULL DEFAULT 0,
    totalneto           numeric(18,2) NOT NULL DEFAULT 0,
    glosa               varchar(300),
    conceptodetraccion  varchar(500),
    otorgar             char(1),
    codigodebarras      text,
    valorhash           text,
    correoelectronico   varchar(100),
    idcomprobantecliente integer,
    idcliente           integer,
    contcontactos       integer,
    nombrearchivoxml    varchar(50),
    alias               varchar(100),
    fldocref            integer      NOT NULL DEFAULT 0,
    tipointegracion     varchar(3),
    nombrearchivoplano  varchar(33),
    correojson          text,
    plantillacorreo     varchar(100),
    correoemisormascara varchar(200),
    sucursal            varchar(100),
    sistemaemision      varchar(100),
    prepago             integer      NOT NULL DEFAULT 0,
    tipoplantilla       varchar(10),
    codigoautenticacioncorreo varchar(3),
    cantidaddetalle     integer      NOT NULL DEFAULT 0,
    estado              integer      NOT NULL DEFAULT 1,
    fechaotorgamiento   timestamp,
    fecharegistro       timestamp    NOT NULL DEFAULT now(),
    UNIQUE (idempresa, tipocomprobante, serie, numero)
);

-- Bytes del XML firmado (@ArchivoXML de usp_Comprobante_regCab)
CREATE TABLE facturacion.comprobantexml (
    idcomprobante       integer PRIMARY KEY REFERENCES facturacion.comprobante (idcomprobante),
    nombrearchivoxml    varchar(100),
    archivoxml          bytea,
    fecharegistro       timestamp NOT NULL DEFAULT now()
);

-- Lineas de detalle (@ComprobanteDetalle): item y la fila tal como llega (columna: valor)
CREATE TABLE facturacion.comprobantedetalle (
    idcomprobantedetalle serial PRIMARY KEY,
    idcomprobante       integer NOT NULL REFERENCES facturacion.comprobante (idcomprobante),
    item                integer,
    datos               jsonb   NOT NULL
);

-- Las demas tablas que llegan a regDet_A/B/C (impuestos, motivos, guias, montos adicionales,
-- detraccion, prepagos...): tabla = nombre del parametro sin '@' (p.ej. 'ComprobanteImpuestos'),
-- fila = posicion en la tabla enviada, datos = la fila (columna: valor).
CREATE TABLE facturacion.comprobantedato (
    idcomprobantedato   serial PRIMARY KEY,
    idcomprobante       integer     NOT NULL REFERENCES facturacion.comprobante (idcomprobante),
    tabla               varchar(60) NOT NULL,
    fila                integer     NOT NULL,
    datos               jsonb       NOT NULL
);

-- Seguimiento de envios y respuestas (tipo 'CP' comprobante, 'RC' resumen, 'RA' baja).
-- respuesta: NULL sin respuesta, 0 aceptado, otro valor = codigo de rechazo/observacion.
CREATE TABLE facturacion.seguimiento (
    idseguimiento       bigserial PRIMARY KEY,
    idempresa           integer      NOT NULL REFERENCES maestro.empresa (idempresa),
    idcomprobante       integer      REFERENCES facturacion.comprobante (idcomprobante),
    tipo                varchar(2)   NOT NULL DEFAULT 'CP',
    tipocomprobante     varchar(2),
    serie               varchar(20),
    numero              varchar(20),
    nombrearchivoxml    varchar(100),
    archivoxml          bytea,
    enviado             varchar(1)   NOT NULL DEFAULT '0',
    fechaenvio          timestamp,
    ticket              varchar(50),
    respuesta           integer,
    codigorespuesta     varchar(10),
    descripcionrespuesta varchar(1000),
    nombrearchivorespuesta varchar(100),
    archivorespuesta    bytea,
    fecharespuesta      timestamp,
    confirmado          boolean      NOT NULL DEFAULT false,
    fechaconfirmacion   timestamp,
    fecharegistro       timestamp    NOT NULL DEFAULT now()
);

-- Errores de la respuesta de SUNAT por seguimiento (columna DescripcionError de los listados)
CREATE TABLE facturacion.seguimientoerror (
    idseguimientoerror  serial PRIMARY KEY,
    idseguimiento       bigint NOT NULL REFERENCES facturacion.seguimiento (idseguimiento),
    codigo              varchar(10)   NOT NULL DEFAULT '',
    descripcionerror    varchar(1000) NOT NULL
);

-- Errores registrados por el log (Facturacion.usp_Error_ins de LogEVDARIA) y por los trabajos
CREATE TABLE facturacion.error (
    iderror             serial PRIMARY KEY,
    fecha               timestamp NOT NULL DEFAULT now(),
    idempresa           integer   NOT NULL DEFAULT 0,
    proyecto            varchar(200),
    clase               varchar(200),
    metodo              varchar(200),
    descripcion         text,
    descripciondetalle  text,
    tipo                varchar(200),
    serie               varchar(200),
    numero              varchar(200)
);
