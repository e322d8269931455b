-- Tablas y procedimientos de RegistrarTipoCambio, RegistrarResumen (resumen diario de boletas, RC)
-- y RegistrarComunicacionBaja (comunicacion de baja, RA), con la convencion de 10_comun.sql.
-- El XML firmado y cifrado de un resumen o de una baja queda en facturacion.seguimiento (tipo 'RC' o 'RA').

CREATE SCHEMA IF NOT EXISTS tvp;

-----------------------------------------------------------------------------------------------
-- Tipo de cambio
-----------------------------------------------------------------------------------------------

-- Tipos de generacion/integracion conocidos (FACTURACION.USP_ValidaGeneracion)
CREATE TABLE facturacion.tipogeneracion (
    codigo          varchar(3)   PRIMARY KEY,
    descripcion     varchar(100) NOT NULL
);

INSERT INTO facturacion.tipogeneracion (codigo, descripcion) VALUES
    ('WS', 'SERVICIO WEB'),
    ('E', 'EXTERNO');

-- Tipo de cambio de una moneda para una fecha, por empresa
CREATE TABLE maestro.tipocambio (
    idtipocambio    serial PRIMARY KEY,
    idempresa       integer       NOT NULL REFERENCES maestro.empresa (idempresa),
    codmoneda       varchar(3)    NOT NULL,
    fechatipocambio date          NOT NULL,
    tipocambio      numeric(12,6) NOT NULL,
    tipogeneracion  varchar(3),
    fecharegistro   timestamp     NOT NULL DEFAULT now(),
    UNIQUE (idempresa, codmoneda, fechatipocambio)
);

-- LNComprobante.ValidarTipoGeneracion: primera celda 0 = el tipo de integracion no existe.
CREATE OR REPLACE FUNCTION facturacion.usp_validageneracion(
    codigo varchar DEFAULT NULL)
RETURNS TABLE ("Existe" integer)
LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer
    FROM facturacion.tipogeneracion t
    WHERE upper(t.codigo) = upper(rtrim(usp_validageneracion.codigo));
$$;

-- ADTipoCambio.Registrar: @Respuesta 0 ya existe para la fecha, -1 empresa desconocida, -2 moneda
-- que no esta en el catalogo o que la empresa no tiene, -3 empresa deshabilitada; si no, el id guardado.
CREATE OR REPLACE FUNCTION maestro.usp_tipocambio_ins_ws(
    OUT respuesta integer,
    fechatipocambio timestamp DEFAULT NULL,
    tipocambio numeric DEFAULT NULL,
    codmoneda varchar DEFAULT NULL,
    ruc varchar DEFAULT NULL,
    tipogeneracion varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
DECLARE
    vidempresa integer;
    videstado integer;
    vmoneda varchar := upper(rtrim(coalesce(usp_tipocambio_ins_ws.codmoneda, '')));
BEGIN
    SELECT e.idempresa, e.idestado INTO vidempresa, videstado
    FROM maestro.empresa e WHERE e.ruc = rtrim(usp_tipocambio_ins_ws.ruc);

    IF vidempresa IS NULL THEN
        respuesta := -1; RETURN;
    END IF;
    IF videstado <> 1 THEN
        respuesta := -3; RETURN;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM maestrogeneral.moneda m
                   JOIN maestro.equivalencia q ON q.codigo = m.codigo AND q.maestro = 'Moneda'
                   WHERE m.codigo = vmoneda AND q.idempresa = vidempresa) THEN
        respuesta := -2; RETURN;
    END IF;
    IF EXISTS (SELECT 1 FROM maestro.tipocambio t
               WHERE t.idempresa = vidempresa AND t.codmoneda = vmoneda
                 AND t.fechatipocambio = usp_tipocambio_ins_ws.fechatipocambio::date) THEN
        respuesta := 0; RETURN;
    END IF;

    INSERT INTO maestro.tipocambio (idempresa, codmoneda, fechatipocambio, tipocambio, tipogeneracion)
    VALUES (vidempresa, vmoneda, usp_tipocambio_ins_ws.fechatipocambio::date,
            usp_tipocambio_ins_ws.tipocambio, rtrim(usp_tipocambio_ins_ws.tipogeneracion))
    RETURNING idtipocambio INTO respuesta;
END;
$$;

-----------------------------------------------------------------------------------------------
-- Resumen diario de boletas (RC)
-----------------------------------------------------------------------------------------------

-- Corte del metodo RegistrarResumen por empresa: desde fechacorte el metodo queda desactivado.
CREATE TABLE facturacion.corteresumendiario (
    idempresa       integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    tipo            varchar(20) NOT NULL,
    fechacorte      timestamp   NOT NULL,
    PRIMARY KEY (idempresa, tipo)
);

-- Cabecera del resumen. rectificatoria: la fecha de emision y algun rango ya estaban en un
-- resumen anterior de la empresa.
CREATE TABLE facturacion.consolidado (
    idconsolidado       serial PRIMARY KEY,
    idempresa           integer      NOT NULL REFERENCES maestro.empresa (idempresa),
    codigogenerado      varchar(50)  NOT NULL,
    fechageneracion     timestamp    NOT NULL,
    fechaemision        timestamp    NOT NULL,
    idconsolidadocliente varchar(50),
    tipogeneracion      varchar(3),
    rectificatoria      integer      NOT NULL DEFAULT 0,
    fecharegistro       timestamp    NOT NULL DEFAULT now()
);

CREATE TABLE facturacion.consolidadodetalle (
    idconsolidadodetalle serial PRIMARY KEY,
    idconsolidado       integer       NOT NULL REFERENCES facturacion.consolidado (idconsolidado),
    item                integer       NOT NULL,
    tipodocumento       varchar(2)    NOT NULL,
    serie               varchar(4)    NOT NULL,
    numeroinicial       integer       NOT NULL,
    numerofinal         integer       NOT NULL,
    total               numeric(18,2) NOT NULL DEFAULT 0,
    totalcargos         numeric(18,2) NOT NULL DEFAULT 0,
    totalgravadas       numeric(18,2) NOT NULL DEFAULT 0,
    totalexonerada      numeric(18,2) NOT NULL DEFAULT 0,
    totalinafectas      numeric(18,2) NOT NULL DEFAULT 0,
    totalexportacion    numeric(18,2) NOT NULL DEFAULT 0,
    totalgratuito       numeric(18,2) NOT NULL DEFAULT 0,
    moneda              varchar(3)    NOT NULL
);

CREATE TABLE facturacion.consolidadodetalleimpuesto (
    idconsolidadodetalleimpuesto serial PRIMARY KEY,
    idconsolidadodetalle integer      NOT NULL REFERENCES facturacion.consolidadodetalle (idconsolidadodetalle),
    importetotal        numeric(18,2) NOT NULL DEFAULT 0,
    importeexplicito    numeric(18,2) NOT NULL DEFAULT 0,
    codigo              varchar(4)    NOT NULL
);

-- El seguimiento del XML de un resumen o de una comunicacion de baja
ALTER TABLE facturacion.seguimiento ADD COLUMN IF NOT EXISTS idconsolidado integer
    REFERENCES facturacion.consolidado (idconsolidado);

-- Columnas de @ConsolidadoDetalle y @ConsolidadoDetalleImpuesto, en el orden de los DataTable
CREATE TYPE tvp.consolidadodetalle AS (
    "ItemDetalle" text, "TipoDocumento" text, "Serie" text, "NumeroInicial" text, "NumeroFinal" text,
    "Total" text, "TotalCargos" text, "TotalGravadas" text, "TotalExonerada" text, "TotalInafectas" text,
    "TotalExportacion" text, "TotalGratuito" text, "Moneda" text);

CREATE TYPE tvp.consolidadodetalleimpuesto AS (
    "ItemDetalle" text, "ImporteTotal" text, "ImporteExplicito" text, "Codigo" text);

-- ADComprobante.ValidarCorteResumenDiario: True = el corte ya rige para la empresa.
CREATE OR REPLACE FUNCTION facturacion.validarcorteresumendiario(
    tipo varchar DEFAULT NULL,
    ruc varchar DEFAULT NULL)
RETURNS TABLE ("Corte" boolean)
LANGUAGE sql STABLE AS $$
    SELECT EXISTS (
        SELECT 1
        FROM facturacion.corteresumendiario c
        JOIN maestro.empresa e ON e.idempresa = c.idempresa
        WHERE e.ruc = rtrim(validarcorteresumendiario.ruc)
          AND c.tipo = rtrim(validarcorteresumendiario.tipo)
          AND c.fechacorte <= now());
$$;

-- ADResumenComprobante.RegistrarTotal: guarda cabecera, lineas e impuestos (unidos por ItemDetalle)
-- y devuelve en @Id el id del resumen.
CREATE OR REPLACE FUNCTION facturacion.usp_consolidado_reg_ws(
    OUT id integer,
    codigogenerado varchar DEFAULT NULL,
    fechageneracion timestamp DEFAULT NULL,
    fechaemision timestamp DEFAULT NULL,
    rucempresa varchar DEFAULT NULL,
    idconsolidadocliente varchar DEFAULT NULL,
    consolidadodetalle json DEFAULT NULL,
    consolidadodetalleimpuesto json DEFAULT NULL,
    tipogeneracion varchar DEFAULT 'WS')
LANGUAGE plpgsql AS $$
DECLARE
    vidempresa integer;
    vrectificatoria integer;
BEGIN
    SELECT e.idempresa INTO vidempresa FROM maestro.empresa e WHERE e.ruc = rtrim(usp_consolidado_reg_ws.rucempresa);
    IF vidempresa IS NULL THEN
        RAISE EXCEPTION 'La empresa con el ruc % no existe', rtrim(usp_consolidado_reg_ws.rucempresa);
    END IF;

    SELECT CASE WHEN EXISTS (
               SELECT 1
               FROM json_populate_recordset(null::tvp.consolidadodetalle, usp_consolidado_reg_ws.consolidadodetalle) d
               JOIN facturacion.consolidadodetalle cd
                 ON cd.tipodocumento = d."TipoDocumento" AND cd.serie = d."Serie"
                AND cd.numeroinicial <= d."NumeroFinal"::integer AND cd.numerofinal >= d."NumeroInicial"::integer
               JOIN facturacion.consolidado c ON c.idconsolidado = cd.idconsolidado
               WHERE c.idempresa = vidempresa
                 AND c.fechaemision::date = usp_consolidado_reg_ws.fechaemision::date)
           THEN 1 ELSE 0 END INTO vrectificatoria;

    INSERT INTO facturacion.consolidado (idempresa, codigogenerado, fechageneracion, fechaemision,
                                         idconsolidadocliente, tipogeneracion, rectificatoria)
    VALUES (vidempresa, usp_consolidado_reg_ws.codigogenerado, usp_consolidado_reg_ws.fechageneracion,
            usp_consolidado_reg_ws.fechaemision, usp_consolidado_reg_ws.idconsolidadocliente,
            rtrim(usp_consolidado_reg_ws.tipogeneracion), vrectificatoria)
    RETURNING idconsolidado INTO id;

    INSERT INTO facturacion.consolidadodetalle (idconsolidado, item, tipodocumento, serie, numeroinicial,
        numerofinal, total, totalcargos, totalgravadas, totalexonerada, totalinafectas, totalexportacion,
        totalgratuito, moneda)
    SELECT id, d."ItemDetalle"::integer, d."TipoDocumento", d."Serie", d."NumeroInicial"::integer,
           d."NumeroFinal"::integer, coalesce(d."Total"::numeric, 0), coalesce(d."TotalCargos"::numeric, 0),
           coalesce(d."TotalGravadas"::numeric, 0), coalesce(d."TotalExonerada"::numeric, 0),
           coalesce(d."TotalInafectas"::numeric, 0), coalesce(d."TotalExportacion"::numeric, 0),
           coalesce(d."TotalGratuito"::numeric, 0), d."Moneda"
    FROM json_populate_recordset(null::tvp.consolidadodetalle, usp_consolidado_reg_ws.consolidadodetalle) d;

    INSERT INTO facturacion.consolidadodetalleimpuesto (idconsolidadodetalle, importetotal, importeexplicito, codigo)
    SELECT cd.idconsolidadodetalle, coalesce(i."ImporteTotal"::numeric, 0),
           coalesce(i."ImporteExplicito"::numeric, 0), i."Codigo"
    FROM json_populate_recordset(null::tvp.consolidadodetalleimpuesto, usp_consolidado_reg_ws.consolidadodetalleimpuesto) i
    JOIN facturacion.consolidadodetalle cd ON cd.idconsolidado = id AND cd.item = i."ItemDetalle"::integer;
END;
$$;

-- ADResumenComprobante.Listar: cinco resultados del resumen @Id.
--   0 cabecera (la cuarta columna es la marca de rectificatoria), 1 lineas, 2 importes por tipo de
--   afectacion (Codigo = catalogo 11: 01 gravado, 02 exonerado, 03 inafecto, 04 exportacion,
--   05 gratuito), 3 tributos, 4 cargos.
CREATE OR REPLACE FUNCTION facturacion.usp_consolidado_lst_ws(
    id varchar DEFAULT NULL,
    OUT cabecera refcursor,
    OUT lineas refcursor,
    OUT importes refcursor,
    OUT tributos refcursor,
    OUT cargos refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vid integer := rtrim(usp_consolidado_lst_ws.id)::integer;
BEGIN
    OPEN cabecera FOR
        SELECT c.codigogenerado AS "CodigoGenerado", c.fechaemision AS "FechaEmision",
               c.fechageneracion AS "FechaGeneracion", c.rectificatoria AS "Rectificatoria"
        FROM facturacion.consolidado c WHERE c.idconsolidado = vid;

    OPEN lineas FOR
        SELECT d.item AS "Item", d.tipodocumento AS "TipoDocumento", d.serie AS "Serie",
               d.numeroinicial AS "NumeroInicial", d.numerofinal AS "NumeroFinal",
               d.idconsolidadodetalle AS "IdConsolidadoDetalle", d.total AS "Total"
        FROM facturacion.consolidadodetalle d WHERE d.idconsolidado = vid ORDER BY d.item;

    OPEN importes FOR
        SELECT a.codigo AS "Codigo", a.importe AS "TotalGravadas", d.idconsolidadodetalle AS "IdConsolidadoDetalle"
        FROM facturacion.consolidadodetalle d
        CROSS JOIN LATERAL (VALUES ('01', d.totalgravadas), ('02', d.totalexonerada), ('03', d.totalinafectas),
                                   ('04', d.totalexportacion), ('05', d.totalgratuito)) a (codigo, importe)
        WHERE d.idconsolidado = vid ORDER BY d.item, a.codigo;

    OPEN tributos FOR
        SELECT i.importetotal AS "ImporteTotal", i.importeexplicito AS "ImporteExplicito", i.codigo AS "Codigo",
               t.descripcion AS "Descripcion", t.codigoun AS "CodigoUN", d.idconsolidadodetalle AS "IdConsolidadoDetalle"
        FROM facturacion.consolidadodetalleimpuesto i
        JOIN facturacion.consolidadodetalle d ON d.idconsolidadodetalle = i.idconsolidadodetalle
        JOIN maestrogeneral.tipotributo t ON t.codigo = i.codigo
        WHERE d.idconsolidado = vid ORDER BY d.item, i.idconsolidadodetalleimpuesto;

    OPEN cargos FOR
        SELECT 'true'::varchar AS "Indicador", d.totalcargos AS "TotalCargos", d.idconsolidadodetalle AS "IdConsolidadoDetalle"
        FROM facturacion.consolidadodetalle d
        WHERE d.idconsolidado = vid AND d.totalcargos > 0 ORDER BY d.item;
END;
$$;

-- ADResumenComprobante.RegistrarSeguimientoConsolidado: el XML del resumen; @ID el seguimiento.
CREATE OR REPLACE FUNCTION facturacion.usp_seguimiento_resumen_ins(
    OUT id integer,
    idconsolidado integer DEFAULT NULL,
    archivoxml bytea DEFAULT NULL,
    nombrearchivoxml varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO facturacion.seguimiento (idempresa, tipo, nombrearchivoxml, archivoxml, idconsolidado)
    SELECT c.idempresa, 'RC', usp_seguimiento_resumen_ins.nombrearchivoxml,
           usp_seguimiento_resumen_ins.archivoxml, c.idconsolidado
    FROM facturacion.consolidado c WHERE c.idconsolidado = usp_seguimiento_resumen_ins.idconsolidado
    RETURNING idseguimiento INTO id;
    IF id IS NULL THEN
        RAISE EXCEPTION 'El resumen % no existe', usp_seguimiento_resumen_ins.idconsolidado;
    END IF;
END;
$$;

-----------------------------------------------------------------------------------------------
-- Comunicacion de baja (RA) y control de anulacion de boletas
-----------------------------------------------------------------------------------------------

-- Puntos de venta habilitados por empresa (Facturacion.uspValidaPuntoVenta)
CREATE TABLE facturacion.puntoventa (
    idpuntoventa        serial PRIMARY KEY,
    idempresa           integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    codigopuntoventa    varchar(6)  NOT NULL,
    mac                 varchar(30) NOT NULL,
    tipointegracion     varchar(3)  NOT NULL DEFAULT 'POS',
    UNIQUE (idempresa, codigopuntoventa)
);

-- Cabecera de la comunicacion de baja de facturas y notas asociadas
CREATE TABLE facturacion.numeradosnoemitidos (
    idnumeradosnoemitidos bigserial PRIMARY KEY,
    idempresa           integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    codigocomunicadobaja varchar(30) NOT NULL,
    nombrexml           varchar(100) NOT NULL,
    fechaemision        date        NOT NULL,
    fechageneracion     date        NOT NULL,
    idcliente           integer,
    tipogeneracion      varchar(3),
    tipointegracion     varchar(3),
    idpuntoventa        integer     NOT NULL DEFAULT 0,
    fecharegistro       timestamp   NOT NULL DEFAULT now()
);

CREATE TABLE facturacion.numeradosnoemitidosdetalle (
    idnumeradosnoemitidosdetalle serial PRIMARY KEY,
    idnumeradosnoemitidos bigint    NOT NULL REFERENCES facturacion.numeradosnoemitidos (idnumeradosnoemitidos),
    item                integer     NOT NULL,
    codigotipodocumento varchar(2)  NOT NULL,
    serie               varchar(4)  NOT NULL,
    numero              varchar(20) NOT NULL,
    motivobaja          varchar(100) NOT NULL DEFAULT ''
);

-- Boletas (y notas asociadas) a anular, que van luego en el resumen diario
CREATE TABLE facturacion.controlanulacion (
    idcontrolanulacion  serial PRIMARY KEY,
    idempresa           integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    idcomprobante       integer     NOT NULL REFERENCES facturacion.comprobante (idcomprobante),
    item                integer     NOT NULL,
    codigotipodocumento varchar(2)  NOT NULL,
    serie               varchar(4)  NOT NULL,
    numero              varchar(20) NOT NULL,
    motivobaja          varchar(100) NOT NULL DEFAULT '',
    fechaemisioncomprobante date    NOT NULL,
    fechaemisioncomunicado date     NOT NULL,
    idcliente           integer,
    tipointegracion     varchar(10),
    fecharegistro       timestamp   NOT NULL DEFAULT now()
);

ALTER TABLE facturacion.seguimiento ADD COLUMN IF NOT EXISTS idnumeradosnoemitidos bigint
    REFERENCES facturacion.numeradosnoemitidos (idnumeradosnoemitidos);

-- Columnas de @NumeradosNoEmitidosDet, en el orden del DataTable
CREATE TYPE tvp.numeradosnoemitidosdet AS (
    "Item" text, "CodigoTipoDocumento" text, "Serie" text, "MotivoBaja" text, "Numero" text);

-- Comprobantes del detalle que la empresa no tiene registrados con esa fecha de emision
-- (el numero se compara por su valor: '00000012' = '12').
CREATE OR REPLACE FUNCTION facturacion.fn_numerados_noregistrados(pidempresa integer, pfecha date, pdetalle json)
RETURNS TABLE (item integer, tipo varchar, serie varchar, numero varchar, motivobaja varchar, idcomprobante integer)
LANGUAGE sql STABLE AS $$
    SELECT d."Item"::integer, d."CodigoTipoDocumento"::varchar, upper(d."Serie")::varchar, d."Numero"::varchar,
           coalesce(d."MotivoBaja", '')::varchar,
           (SELECT c.idcomprobante FROM facturacion.comprobante c
            WHERE c.idempresa = pidempresa AND c.tipocomprobante = d."CodigoTipoDocumento"
              AND upper(c.serie) = upper(d."Serie")
              AND ltrim(c.numero, '0') = ltrim(d."Numero", '0')
              AND c.fechaemision::date = pfecha
            LIMIT 1)
    FROM json_populate_recordset(null::tvp.numeradosnoemitidosdet, pdetalle) d;
$$;

-- ADNumeradosNoEmitidosCab.ValidarPuntoVenta: "mensaje,IdPuntoVenta"; mensaje vacio = valido. El
-- mensaje va como "codigo|texto", como los demas errores de LNNumeradosNoEmitidosCab.ValidarPuntoVenta.
CREATE OR REPLACE FUNCTION facturacion.uspvalidapuntoventa(
    tipointegracion varchar DEFAULT NULL,
    mac varchar DEFAULT NULL,
    codigopuntoventa varchar DEFAULT NULL,
    rucemisor varchar DEFAULT NULL)
RETURNS varchar
LANGUAGE sql STABLE AS $$
    SELECT coalesce(
        (SELECT ',' || p.idpuntoventa
         FROM facturacion.puntoventa p
         JOIN maestro.empresa e ON e.idempresa = p.idempresa
         WHERE e.ruc = rtrim(uspvalidapuntoventa.rucemisor)
           AND upper(p.codigopuntoventa) = upper(rtrim(uspvalidapuntoventa.codigopuntoventa))
           AND upper(p.mac) = upper(rtrim(uspvalidapuntoventa.mac))
           AND upper(p.tipointegracion) = upper(rtrim(uspvalidapuntoventa.tipointegracion))),
        '-8|El punto de venta ' || coalesce(rtrim(uspvalidapuntoventa.codigopuntoventa), '')
            || ' no se encuentra registrado para la empresa ' || coalesce(rtrim(uspvalidapuntoventa.rucemisor), '') || ',0');
$$;

-- ADNumeradosNoEmitidosCab.RegistrarTotal (lado facturas): guarda la cabecera y el detalle y le da
-- su codigo RA-<fecha de generacion>-<correlativo del dia>. Respuesta 0 = guardado; otro valor trae
-- el motivo en Mensaje (empresa desconocida o un comprobante no registrado).
CREATE OR REPLACE FUNCTION facturacion.usp_numeradosnoemitidos_registracomunicadobaja(
    idempresa integer DEFAULT NULL,
    fechaemision timestamp DEFAULT NULL,
    fechageneracion timestamp DEFAULT NULL,
    numeradosnoemitidosdet json DEFAULT NULL,
    idcliente integer DEFAULT 0,
    tipogeneracion varchar DEFAULT 'WS',
    tipointegracion varchar DEFAULT '',
    idpuntoventa integer DEFAULT 0)
RETURNS TABLE ("Respuesta" integer, "Mensaje" varchar, "IdNumeradosNoEmitidos" bigint,
               "CodigoComunicadoBaja" varchar, "NombreXML" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vruc varchar;
    vfalta record;
    vcodigo varchar;
    vnombre varchar;
    vid bigint;
BEGIN
    SELECT e.ruc INTO vruc FROM maestro.empresa e WHERE e.idempresa = usp_numeradosnoemitidos_registracomunicadobaja.idempresa;
    IF vruc IS NULL THEN
        RETURN QUERY SELECT 1, ('La empresa ' || coalesce(usp_numeradosnoemitidos_registracomunicadobaja.idempresa::varchar, '')
                                || ' no existe')::varchar, NULL::bigint, NULL::varchar, NULL::varchar;
        RETURN;
    END IF;

    SELECT f.serie, f.numero INTO vfalta
    FROM facturacion.fn_numerados_noregistrados(usp_numeradosnoemitidos_registracomunicadobaja.idempresa,
             usp_numeradosnoemitidos_registracomunicadobaja.fechaemision::date,
             usp_numeradosnoemitidos_registracomunicadobaja.numeradosnoemitidosdet) f
    WHERE f.idcomprobante IS NULL ORDER BY f.item LIMIT 1;
    IF FOUND THEN
        RETURN QUERY SELECT 1, ('El comprobante ' || vfalta.serie || '-' || vfalta.numero || ' con fecha de emisión '
                                || to_char(usp_numeradosnoemitidos_registracomunicadobaja.fechaemision, 'YYYY-MM-DD')
                                || ', no se encuentra registrado en la base de datos.')::varchar,
                            NULL::bigint, NULL::varchar, NULL::varchar;
        RETURN;
    END IF;

    vcodigo := 'RA-' || to_char(usp_numeradosnoemitidos_registracomunicadobaja.fechageneracion, 'YYYYMMDD') || '-'
               || (SELECT count(*) + 1 FROM facturacion.numeradosnoemitidos n
                   WHERE n.idempresa = usp_numeradosnoemitidos_registracomunicadobaja.idempresa
                     AND n.fechageneracion = usp_numeradosnoemitidos_registracomunicadobaja.fechageneracion::date);
    vnombre := vruc || '-' || vcodigo || '.xml';

    INSERT INTO facturacion.numeradosnoemitidos (idempresa, codigocomunicadobaja, nombrexml, fechaemision,
        fechageneracion, idcliente, tipogeneracion, tipointegracion, idpuntoventa)
    VALUES (usp_numeradosnoemitidos_registracomunicadobaja.idempresa, vcodigo, vnombre,
            usp_numeradosnoemitidos_registracomunicadobaja.fechaemision::date,
            usp_numeradosnoemitidos_registracomunicadobaja.fechageneracion::date,
            usp_numeradosnoemitidos_registracomunicadobaja.idcliente,
            rtrim(usp_numeradosnoemitidos_registracomunicadobaja.tipogeneracion),
            rtrim(usp_numeradosnoemitidos_registracomunicadobaja.tipointegracion),
            coalesce(usp_numeradosnoemitidos_registracomunicadobaja.idpuntoventa, 0))
    RETURNING idnumeradosnoemitidos INTO vid;

    INSERT INTO facturacion.numeradosnoemitidosdetalle (idnumeradosnoemitidos, item, codigotipodocumento, serie, numero, motivobaja)
    SELECT vid, d."Item"::integer, d."CodigoTipoDocumento", upper(d."Serie"), d."Numero", coalesce(d."MotivoBaja", '')
    FROM json_populate_recordset(null::tvp.numeradosnoemitidosdet, usp_numeradosnoemitidos_registracomunicadobaja.numeradosnoemitidosdet) d;

    RETURN QUERY SELECT 0, ''::varchar, vid, vcodigo, vnombre;
END;
$$;

-- ADNumeradosNoEmitidosCab.RegistrarComunicadoBajaXML: el XML de la baja; ExecuteNonQuery ve las
-- filas insertadas (1 = guardado).
CREATE OR REPLACE FUNCTION facturacion.usp_seguimiento_xml_ra_insert(
    idnumeradosnoemitidos bigint DEFAULT NULL,
    archivoxml bytea DEFAULT NULL,
    OUT rows_affected integer)
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO facturacion.seguimiento (idempresa, tipo, nombrearchivoxml, archivoxml, idnumeradosnoemitidos)
    SELECT n.idempresa, 'RA', n.nombrexml, usp_seguimiento_xml_ra_insert.archivoxml, n.idnumeradosnoemitidos
    FROM facturacion.numeradosnoemitidos n
    WHERE n.idnumeradosnoemitidos = usp_seguimiento_xml_ra_insert.idnumeradosnoemitidos;
    GET DIAGNOSTICS rows_affected = ROW_COUNT;
END;
$$;

-- ADNumeradosNoEmitidosCab.EliminarComunicadoBajaXML: borra un intento fallido (su XML, detalle y
-- cabecera). Sin id no borra nada.
CREATE OR REPLACE FUNCTION facturacion.usp_numeradosemitidos_del(
    idnumeradosnoemitidos bigint DEFAULT NULL,
    OUT rows_affected integer)
LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM facturacion.seguimiento s WHERE s.idnumeradosnoemitidos = usp_numeradosemitidos_del.idnumeradosnoemitidos;
    DELETE FROM facturacion.numeradosnoemitidosdetalle d WHERE d.idnumeradosnoemitidos = usp_numeradosemitidos_del.idnumeradosnoemitidos;
    DELETE FROM facturacion.numeradosnoemitidos n WHERE n.idnumeradosnoemitidos = usp_numeradosemitidos_del.idnumeradosnoemitidos;
    GET DIAGNOSTICS rows_affected = ROW_COUNT;
END;
$$;

-- LNNumeradosNoEmitidosCab.RegistrarControlAnulacion (lado boletas). Primer resultado: Registro
-- (0 = procesado) y Mensaje; segundo: los comprobantes no registrados (Serie, Numero, FechaEmision).
-- Solo si todos estan registrados se guardan las filas de control.
CREATE OR REPLACE FUNCTION facturacion.usp_registrarcontrolanulacion(
    ruc varchar DEFAULT NULL,
    fechaemisioncomprobante date DEFAULT NULL,
    fechaemisioncomunicado date DEFAULT NULL,
    idcliente integer DEFAULT 0,
    tipointegracion varchar DEFAULT 'WS',
    numeradosnoemitidosdet json DEFAULT NULL,
    OUT registro refcursor,
    OUT faltantes refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vidempresa integer;
BEGIN
    SELECT e.idempresa INTO vidempresa FROM maestro.empresa e WHERE e.ruc = rtrim(usp_registrarcontrolanulacion.ruc);
    IF vidempresa IS NULL THEN
        OPEN registro FOR SELECT 1 AS "Registro",
            ('La empresa con el ruc ' || coalesce(rtrim(usp_registrarcontrolanulacion.ruc), '') || ' no existe')::varchar AS "Mensaje";
        OPEN faltantes FOR SELECT NULL::varchar AS "Serie", NULL::varchar AS "Numero", NULL::varchar AS "FechaEmision" WHERE false;
        RETURN;
    END IF;

    IF NOT EXISTS (SELECT 1 FROM facturacion.fn_numerados_noregistrados(vidempresa,
                       usp_registrarcontrolanulacion.fechaemisioncomprobante,
                       usp_registrarcontrolanulacion.numeradosnoemitidosdet) f WHERE f.idcomprobante IS NULL) THEN
        INSERT INTO facturacion.controlanulacion (idempresa, idcomprobante, item, codigotipodocumento, serie, numero,
            motivobaja, fechaemisioncomprobante, fechaemisioncomunicado, idcliente, tipointegracion)
        SELECT vidempresa, f.idcomprobante, f.item, f.tipo, f.serie, f.numero, f.motivobaja,
               usp_registrarcontrolanulacion.fechaemisioncomprobante, usp_registrarcontrolanulacion.fechaemisioncomunicado,
               usp_registrarcontrolanulacion.idcliente, rtrim(usp_registrarcontrolanulacion.tipointegracion)
        FROM facturacion.fn_numerados_noregistrados(vidempresa, usp_registrarcontrolanulacion.fechaemisioncomprobante,
                                                    usp_registrarcontrolanulacion.numeradosnoemitidosdet) f
        ORDER BY f.item;
    END IF;

    OPEN registro FOR SELECT 0 AS "Registro", ''::varchar AS "Mensaje";
    OPEN faltantes FOR
        SELECT f.serie AS "Serie", f.numero AS "Numero",
               to_char(usp_registrarcontrolanulacion.fechaemisioncomprobante, 'YYYY-MM-DD')::varchar AS "FechaEmision"
        FROM facturacion.fn_numerados_noregistrados(vidempresa, usp_registrarcontrolanulacion.fechaemisioncomprobante,
                                                    usp_registrarcontrolanulacion.numeradosnoemitidosdet) f
        WHERE f.idcomprobante IS NULL ORDER BY f.item;
END;
$$;
