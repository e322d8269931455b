-- Adjuntos de los comprobantes (ADAdjunto: RegistrarAdjunto, ConsultarComprobanteAdjunto,
-- ConsultarAdjunto) y correos de los comprobantes (ADEstadoCorreo, ADCorreoReenvio:
-- ConsultaEstadoCorreo, ConfirmaEstadoCorreo, ConsultaEstadoCorreoComprobante, ReenviarCorreo).
-- Convencion de 10_comun.sql. Los comprobantes son los de facturacion.comprobante (registro); el
-- numero se compara sin ceros a la izquierda y la serie sin distinguir mayusculas.

CREATE SCHEMA IF NOT EXISTS tvp;

-----------------------------------------------------------------------------------------------
-- Tablas
-----------------------------------------------------------------------------------------------

-- Adjuntos por empresa: si la empresa puede adjuntar y el tamanio maximo de cada archivo (MB)
CREATE TABLE facturacion.adjuntoempresa (
    idempresa       integer PRIMARY KEY REFERENCES maestro.empresa (idempresa),
    habilitado      boolean NOT NULL DEFAULT false,
    tamaniomb       integer NOT NULL DEFAULT 0
);

-- Tipos de comprobante (codigo del catalogo) que admiten adjuntos, por empresa
CREATE TABLE facturacion.adjuntotipocomprobante (
    idempresa       integer    NOT NULL REFERENCES maestro.empresa (idempresa),
    tipocomprobante varchar(2) NOT NULL,
    PRIMARY KEY (idempresa, tipocomprobante)
);

-- Extensiones permitidas (sin el punto, en minusculas), por empresa
CREATE TABLE facturacion.adjuntoextension (
    idempresa       integer     NOT NULL REFERENCES maestro.empresa (idempresa),
    extension       varchar(10) NOT NULL,
    PRIMARY KEY (idempresa, extension)
);

-- Archivos adjuntos de un comprobante. item: numero del adjunto en el comprobante (el de la lista
-- enviada, a continuacion de los ya guardados). entregadoemisor / entregadoreceptor: ya listado por
-- ConsultarComprobanteAdjunto al emisor (TipoPeticion 1) / al receptor (TipoPeticion 2).
CREATE TABLE facturacion.adjunto (
    idadjunto           bigserial PRIMARY KEY,
    idcomprobante       integer      NOT NULL REFERENCES facturacion.comprobante (idcomprobante),
    item                integer      NOT NULL,
    nombrearchivo       varchar(200) NOT NULL,
    archivo             bytea        NOT NULL,
    tamanio             bigint       NOT NULL DEFAULT 0,
    fecharegistro       timestamp    NOT NULL DEFAULT now(),
    entregadoemisor     boolean      NOT NULL DEFAULT false,
    fechaentregaemisor  timestamp,
    entregadoreceptor   boolean      NOT NULL DEFAULT false,
    fechaentregareceptor timestamp,
    UNIQUE (idcomprobante, item)
);

-- Correos de los comprobantes (los registra el programa que envia los correos; ReenviarCorreo
-- registra los reenvios). estado: 1 pendiente, 2 enviado, 3 cancelado (mensajecancelacion dice por
-- que), 4 confirmado por la empresa (ConfirmaEstadoCorreo). tipocorreo: 'EMISION' o 'REENVIO'.
CREATE TABLE correo.correo (
    idcorreo            bigserial PRIMARY KEY,
    idcomprobante       integer       NOT NULL REFERENCES facturacion.comprobante (idcomprobante),
    tipocorreo          varchar(20)   NOT NULL DEFAULT 'EMISION',
    de                  varchar(200)  NOT NULL DEFAULT '',
    para                varchar(1200) NOT NULL,
    correocc            varchar(1200) NOT NULL DEFAULT '',
    correocco           varchar(1200) NOT NULL DEFAULT '',
    asunto              varchar(200)  NOT NULL DEFAULT '',
    codigoplantilla     varchar(3)    NOT NULL DEFAULT 'EST',
    aplicacion          varchar(100)  NOT NULL DEFAULT '',
    rucreceptor         varchar(20)   NOT NULL DEFAULT '',
    estado              integer       NOT NULL DEFAULT 1,
    mensajecancelacion  varchar(500),
    fecharegistro       timestamp     NOT NULL DEFAULT now(),
    fechaenvio          timestamp,
    fechaconfirmacion   timestamp
);

-- Filas de las tablas de valores (@Adjuntos de usp_Adjunto_ins, @IddocEx de usp_Adjunto_upd),
-- columnas en el orden del DataTable que arma el codigo
CREATE TYPE tvp.adjuntos AS ("item" integer, "NombreArchivo" text, "Archivo" bytea, "Tamanio" bigint);
CREATE TYPE tvp.iddocex AS ("IddocEx" text);

-----------------------------------------------------------------------------------------------
-- Apoyo
-----------------------------------------------------------------------------------------------

-- Codigo del catalogo de un tipo de comprobante enviado por la empresa: traducido por sus
-- equivalencias si las usa (maestrosactivos.tipodocumento), si no el mismo codigo.
CREATE OR REPLACE FUNCTION facturacion.fn_adjunto_tipocomprobante(pruc varchar, ptipo varchar)
RETURNS varchar
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN coalesce(m.tipodocumento, false)
                THEN maestro.fn_equivalencia('TipoComprobante', ptipo, pruc)
                ELSE upper(rtrim(ptipo)) END
    FROM (SELECT 1) x
    LEFT JOIN maestro.empresa e ON e.ruc = rtrim(pruc)
    LEFT JOIN maestro.maestrosactivos m ON m.idempresa = e.idempresa;
$$;

-- Id del comprobante de la empresa emisora (por RUC), tipo (codigo del catalogo), serie y numero
CREATE OR REPLACE FUNCTION facturacion.fn_adjunto_comprobante(pruc varchar, ptipo varchar, pserie varchar, pnumero varchar)
RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT c.idcomprobante
    FROM facturacion.comprobante c
    JOIN maestro.empresa e ON e.idempresa = c.idempresa
    WHERE e.ruc = rtrim(pruc)
      AND c.tipocomprobante = upper(rtrim(ptipo))
      AND upper(c.serie) = upper(rtrim(pserie))
      AND ltrim(c.numero, '0') = ltrim(rtrim(pnumero), '0')
    ORDER BY c.idcomprobante DESC
    LIMIT 1;
$$;

-----------------------------------------------------------------------------------------------
-- Adjuntos (ADAdjunto, ADEmpresa.MaestroEquivalenciaEmpresa)
-----------------------------------------------------------------------------------------------

-- ADAdjunto.validar_adjuntos (con el tipo de comprobante que envia la empresa): Rows(0)(0) =
-- "empresa,tipo,comprobante": la empresa puede adjuntar, el tipo de comprobante admite adjuntos, el
-- comprobante existe; "1" si, "0" no.
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_validar(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL)
RETURNS TABLE ("Validacion" varchar)
LANGUAGE sql STABLE AS $$
    WITH p AS (
        SELECT e.idempresa,
               facturacion.fn_adjunto_tipocomprobante(usp_adjunto_validar.ruc, usp_adjunto_validar.tipocomprobante) AS tipo
        FROM (SELECT 1) x
        LEFT JOIN maestro.empresa e ON e.ruc = rtrim(usp_adjunto_validar.ruc))
    SELECT (CASE WHEN EXISTS (SELECT 1 FROM facturacion.adjuntoempresa a
                              WHERE a.idempresa = p.idempresa AND a.habilitado) THEN '1' ELSE '0' END
            || ',' ||
            CASE WHEN EXISTS (SELECT 1 FROM facturacion.adjuntotipocomprobante t
                              WHERE t.idempresa = p.idempresa AND t.tipocomprobante = p.tipo) THEN '1' ELSE '0' END
            || ',' ||
            CASE WHEN facturacion.fn_adjunto_comprobante(usp_adjunto_validar.ruc, p.tipo, usp_adjunto_validar.serie,
                                                         usp_adjunto_validar.numero) IS NOT NULL THEN '1' ELSE '0' END)::varchar
    FROM p;
$$;

-- ADAdjunto.validar_tamaño_MB: Rows(0)(0) = tamanio maximo de cada archivo en MB (0 sin configurar)
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_tamaniomb(
    ruc varchar DEFAULT NULL)
RETURNS TABLE ("TamanioMB" integer)
LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT a.tamaniomb
                     FROM facturacion.adjuntoempresa a
                     JOIN maestro.empresa e ON e.idempresa = a.idempresa
                     WHERE e.ruc = rtrim(usp_adjunto_tamaniomb.ruc)), 0);
$$;

-- ADAdjunto.ValidarExtenciones: Rows(0)(0) > 0 si la extension (sin punto) esta permitida
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_validarextension(
    idempresa integer DEFAULT NULL,
    extension varchar DEFAULT NULL)
RETURNS TABLE ("Cantidad" integer)
LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer
    FROM facturacion.adjuntoextension x
    WHERE x.idempresa = usp_adjunto_validarextension.idempresa
      AND x.extension = lower(rtrim(usp_adjunto_validarextension.extension));
$$;

-- ADAdjunto.ValidarNombre_Adjunto (tipo ya traducido): cuantos adjuntos del comprobante tienen ese
-- nombre (> 0: ya registrado)
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_validarnombre(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    nombrearchivo varchar DEFAULT NULL)
RETURNS TABLE ("Cantidad" integer)
LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer
    FROM facturacion.adjunto a
    WHERE a.idcomprobante = facturacion.fn_adjunto_comprobante(usp_adjunto_validarnombre.ruc,
              usp_adjunto_validarnombre.tipocomprobante, usp_adjunto_validarnombre.serie, usp_adjunto_validarnombre.numero)
      AND lower(a.nombrearchivo) = lower(rtrim(usp_adjunto_validarnombre.nombrearchivo));
$$;

-- ADAdjunto.Registro_Adjuntos (tipo ya traducido): guarda los archivos de @Adjuntos (item,
-- NombreArchivo, Archivo, Tamanio); cada item va a continuacion de los adjuntos ya guardados del
-- comprobante. Sin comprobante es un error (Registro_Adjuntos devuelve False).
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_ins(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    adjuntos json DEFAULT NULL)
RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    vidcomprobante integer := facturacion.fn_adjunto_comprobante(usp_adjunto_ins.ruc, usp_adjunto_ins.tipocomprobante,
                                                                 usp_adjunto_ins.serie, usp_adjunto_ins.numero);
    vultimo integer;
BEGIN
    IF vidcomprobante IS NULL THEN
        RAISE EXCEPTION 'El comprobante %-%-% de la empresa % no existe', usp_adjunto_ins.tipocomprobante,
            usp_adjunto_ins.serie, usp_adjunto_ins.numero, usp_adjunto_ins.ruc;
    END IF;

    SELECT coalesce(max(a.item), 0) INTO vultimo FROM facturacion.adjunto a WHERE a.idcomprobante = vidcomprobante;

    INSERT INTO facturacion.adjunto (idcomprobante, item, nombrearchivo, archivo, tamanio)
    SELECT vidcomprobante, vultimo + r."item", r."NombreArchivo", r."Archivo", coalesce(r."Tamanio", length(r."Archivo"))
    FROM json_populate_recordset(null::tvp.adjuntos, usp_adjunto_ins.adjuntos) r;
END;
$$;

-- ADAdjunto.ListaDocumentoAdjunto: adjuntos registrados desde el dia de @FechaConsulta de los
-- comprobantes que la empresa emitio (@TipoConsultaComprobante 1) o recibio (2: su RUC es el del
-- cliente). @TipoConsulta 1: todos; 2: solo los que aun no se le listaron. Equivalencia es el codigo
-- propio de la empresa para el tipo (M_TipoComprobante: la empresa usa equivalencias);
-- IddocEx identifica el adjunto para usp_Adjunto_upd.
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_lst(
    idempresa integer DEFAULT NULL,
    tipoconsulta integer DEFAULT 1,
    tipoconsultacomprobante integer DEFAULT 1,
    fechaconsulta timestamp DEFAULT NULL)
RETURNS TABLE ("Item" integer, "RucEmisor" varchar, "RucReceptor" varchar, "M_TipoComprobante" boolean,
               "Equivalencia" varchar, "TipoComprobante" varchar, "Serie" varchar, "Numero" varchar,
               "NombreArchivo" varchar, "IddocEx" varchar)
LANGUAGE sql STABLE AS $$
    SELECT a.item, em.ruc, c.ruc,
           coalesce(m.tipodocumento, false),
           coalesce((SELECT q.equivalencia FROM maestro.equivalencia q
                     WHERE q.idempresa = pe.idempresa AND q.maestro = 'TipoComprobante' AND q.codigo = c.tipocomprobante
                     ORDER BY q.idequivalencia LIMIT 1), c.tipocomprobante),
           c.tipocomprobante, c.serie, c.numero, a.nombrearchivo, a.idadjunto::varchar
    FROM maestro.empresa pe
    JOIN facturacion.comprobante c
      ON (usp_adjunto_lst.tipoconsultacomprobante = 1 AND c.idempresa = pe.idempresa)
      OR (usp_adjunto_lst.tipoconsultacomprobante = 2 AND rtrim(c.ruc) = pe.ruc)
    JOIN maestro.empresa em ON em.idempresa = c.idempresa
    JOIN facturacion.adjunto a ON a.idcomprobante = c.idcomprobante
    LEFT JOIN maestro.maestrosactivos m ON m.idempresa = pe.idempresa
    WHERE pe.idempresa = usp_adjunto_lst.idempresa
      AND a.fecharegistro >= usp_adjunto_lst.fechaconsulta::date
      AND (usp_adjunto_lst.tipoconsulta <> 2
           OR (usp_adjunto_lst.tipoconsultacomprobante = 1 AND NOT a.entregadoemisor)
           OR (usp_adjunto_lst.tipoconsultacomprobante = 2 AND NOT a.entregadoreceptor))
    ORDER BY a.idadjunto;
$$;

-- ADAdjunto.ActualizarListaDocumentoAdjunto: marca como listados al emisor
-- (@TipoConsultaComprobante 1) o al receptor (2) los adjuntos de @IddocEx.
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_upd(
    tipoconsulta integer DEFAULT 1,
    tipoconsultacomprobante integer DEFAULT 1,
    fechaconsulta timestamp DEFAULT NULL,
    iddocex json DEFAULT NULL)
RETURNS void
LANGUAGE sql AS $$
    UPDATE facturacion.adjunto a SET
        entregadoemisor      = a.entregadoemisor OR usp_adjunto_upd.tipoconsultacomprobante = 1,
        fechaentregaemisor   = CASE WHEN usp_adjunto_upd.tipoconsultacomprobante = 1 THEN now() ELSE a.fechaentregaemisor END,
        entregadoreceptor    = a.entregadoreceptor OR usp_adjunto_upd.tipoconsultacomprobante = 2,
        fechaentregareceptor = CASE WHEN usp_adjunto_upd.tipoconsultacomprobante = 2 THEN now() ELSE a.fechaentregareceptor END
    WHERE a.idadjunto::text IN (SELECT rtrim(r."IddocEx")
                                FROM json_populate_recordset(null::tvp.iddocex, usp_adjunto_upd.iddocex) r);
$$;

-- ADAdjunto.ConsultarAdjunto (tipo ya traducido): siempre una fila. Busqueda '2' si el comprobante
-- de @RucEmisor a @RucReceptor no existe (o la empresa @IdEmpresa no es su emisor con
-- @TipoPeticion 1 ni su receptor con 2); si existe '1' con NombreArchivo y Archivo del @Item
-- (NULL si no hay ese adjunto).
CREATE OR REPLACE FUNCTION facturacion.usp_adjunto_consultar(
    idempresa integer DEFAULT NULL,
    rucemisor varchar DEFAULT NULL,
    rucreceptor varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    item integer DEFAULT NULL,
    tipopeticion integer DEFAULT 1)
RETURNS TABLE ("Busqueda" varchar, "NombreArchivo" varchar, "Archivo" bytea)
LANGUAGE sql STABLE AS $$
    WITH c AS (
        SELECT c.idcomprobante
        FROM facturacion.comprobante c
        JOIN maestro.empresa em ON em.idempresa = c.idempresa
        JOIN maestro.empresa pe ON pe.idempresa = usp_adjunto_consultar.idempresa
        WHERE c.idcomprobante = facturacion.fn_adjunto_comprobante(usp_adjunto_consultar.rucemisor,
                  usp_adjunto_consultar.tipocomprobante, usp_adjunto_consultar.serie, usp_adjunto_consultar.numero)
          AND rtrim(c.ruc) = rtrim(usp_adjunto_consultar.rucreceptor)
          AND ((usp_adjunto_consultar.tipopeticion = 1 AND em.idempresa = pe.idempresa)
            OR (usp_adjunto_consultar.tipopeticion = 2 AND rtrim(c.ruc) = pe.ruc)))
    SELECT CASE WHEN c.idcomprobante IS NULL THEN '2' ELSE '1' END::varchar, a.nombrearchivo, a.archivo
    FROM (SELECT 1) x
    LEFT JOIN c ON true
    LEFT JOIN facturacion.adjunto a ON a.idcomprobante = c.idcomprobante AND a.item = usp_adjunto_consultar.item;
$$;

-- ADEmpresa.MaestroEquivalenciaEmpresa (@IdEmpresa llega como texto): los indicadores de la empresa
CREATE OR REPLACE FUNCTION facturacion.usp_maestroequivalenciaempresa_lst(
    idempresa varchar DEFAULT NULL)
RETURNS TABLE ("TipoDocumento" boolean, "Moneda" boolean, "UnidadMedida" boolean, "Pais" boolean,
               "MotivoDescuentoCargo" boolean, "TipoTributo" boolean, "TipoDocumentoIdentidad" boolean,
               "TipoAfectacionIgv" boolean, "TipoSistemaISC" boolean, "MotivoEmisionNotaCredito" boolean,
               "MotivoEmisionNotaDebito" boolean, "TipoImporteBoletasVenta" boolean,
               "TipoDocumentoReferencia" boolean, "CategoriaTributos" boolean)
LANGUAGE sql STABLE AS $$
    SELECT m.tipodocumento, m.moneda, m.unidadmedida, m.pais, m.motivodescuentocargo, m.tipotributo,
           m.tipodocumentoidentidad, m.tipoafectacionigv, m.tiposistemaisc, m.motivoemisionnotacredito,
           m.motivoemisionnotadebito, m.tipoimporteboletasventa, m.tipodocumentoreferencia, m.categoriatributos
    FROM maestro.maestrosactivos m
    WHERE m.idempresa::text = rtrim(usp_maestroequivalenciaempresa_lst.idempresa);
$$;

-----------------------------------------------------------------------------------------------
-- Correos (ADEstadoCorreo, ADCorreoReenvio)
-----------------------------------------------------------------------------------------------

-- Columnas de un correo tal como las leen ADEstadoCorreo (De, Para, Asunto, TipoCorreo,
-- TipoComprobante, Serie, Numero nunca NULL; MensajeCancelacion no NULL con Estado 3)
CREATE OR REPLACE VIEW correo.vcorreo AS
    SELECT r.idcorreo, r.idcomprobante, c.idempresa, c.fechaemision,
           r.de, r.para, r.asunto, r.fecharegistro, r.fechaenvio, r.estado,
           coalesce(r.mensajecancelacion, '') AS mensajecancelacion,
           r.tipocorreo, c.tipocomprobante, c.serie, c.numero
    FROM correo.correo r
    JOIN facturacion.comprobante c ON c.idcomprobante = r.idcomprobante;

-- ADEstadoCorreo.ConsultaEstadoCorreo: primer resultado (Codigo, Descripcion): 0, o 12 sin correos;
-- segundo: hasta @cantidad correos de los comprobantes de la empresa emitidos el dia @fechaemision
-- (texto aaaa/mm/dd, aaaa-mm-dd o dd/mm/aaaa).
CREATE OR REPLACE FUNCTION correo.usp_consultarestadocorreos(
    ruc varchar DEFAULT NULL,
    cantidad integer DEFAULT NULL,
    fechaemision varchar DEFAULT NULL,
    OUT resultado refcursor,
    OUT correos refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vtexto varchar := replace(rtrim(coalesce(usp_consultarestadocorreos.fechaemision, '')), '-', '/');
    vfecha date;
    vidempresa integer;
    vcantidad integer := greatest(coalesce(usp_consultarestadocorreos.cantidad, 0), 0);
    vhay boolean;
BEGIN
    vfecha := CASE WHEN vtexto ~ '^\d{4}/' THEN to_date(vtexto, 'YYYY/MM/DD') ELSE to_date(vtexto, 'DD/MM/YYYY') END;
    SELECT e.idempresa INTO vidempresa FROM maestro.empresa e WHERE e.ruc = rtrim(usp_consultarestadocorreos.ruc);
    vhay := vcantidad > 0 AND EXISTS (SELECT 1 FROM correo.vcorreo v
                                      WHERE v.idempresa = vidempresa AND v.fechaemision::date = vfecha);

    OPEN resultado FOR
        SELECT CASE WHEN vhay THEN 0 ELSE 12 END AS "Codigo",
               CASE WHEN vhay THEN 'Consulta realizada correctamente.'
                    ELSE 'No se encontraron registros con los parámetros especificados.' END::varchar AS "Descripcion";

    OPEN correos FOR
        SELECT v.idcorreo AS "IdCorreo", v.de::varchar AS "De", v.para::varchar AS "Para",
               v.asunto::varchar AS "Asunto", v.fecharegistro AS "FechaRegistro", v.fechaenvio AS "FechaEnvio",
               v.estado AS "Estado", v.mensajecancelacion::varchar AS "MensajeCancelacion",
               v.tipocorreo::varchar AS "TipoCorreo", v.tipocomprobante::varchar AS "TipoComprobante",
               v.serie::varchar AS "Serie", v.numero::varchar AS "Numero"
        FROM correo.vcorreo v
        WHERE v.idempresa = vidempresa AND v.fechaemision::date = vfecha
        ORDER BY v.idcorreo
        LIMIT vcantidad;
END;
$$;

-- ADEstadoCorreo.ConfirmaEstadoCorreo: el correo @idCorreo de la empresa pasa a confirmado
-- (estado 4). Una fila (Codigo, Descripcion): 0, o 7 si la empresa no tiene ese correo.
CREATE OR REPLACE FUNCTION correo.usp_confirmarestadocorreo(
    ruc varchar DEFAULT NULL,
    idcorreo bigint DEFAULT NULL)
RETURNS TABLE ("Codigo" integer, "Descripcion" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vfilas integer;
BEGIN
    UPDATE correo.correo r SET estado = 4, fechaconfirmacion = now()
    FROM facturacion.comprobante c, maestro.empresa e
    WHERE r.idcorreo = usp_confirmarestadocorreo.idcorreo
      AND c.idcomprobante = r.idcomprobante
      AND e.idempresa = c.idempresa
      AND e.ruc = rtrim(usp_confirmarestadocorreo.ruc);
    GET DIAGNOSTICS vfilas = ROW_COUNT;

    IF vfilas = 0 THEN
        RETURN QUERY SELECT 7, ('No existe el correo ' || usp_confirmarestadocorreo.idcorreo || ' de la empresa '
                               || coalesce(usp_confirmarestadocorreo.ruc, '') || '.')::varchar;
    ELSE
        RETURN QUERY SELECT 0, ('Se confirmó el estado del correo ' || usp_confirmarestadocorreo.idcorreo || '.')::varchar;
    END IF;
END;
$$;

-- ADEstadoCorreo.ConsultaEstadoCorreoComprobante: primer resultado (Codigo, Descripcion): 0, o 9 si
-- el comprobante no esta registrado; segundo: sus correos.
CREATE OR REPLACE FUNCTION correo.usp_consultarestadocorreocomprobante(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    OUT resultado refcursor,
    OUT correos refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vidcomprobante integer := facturacion.fn_adjunto_comprobante(usp_consultarestadocorreocomprobante.ruc,
        facturacion.fn_adjunto_tipocomprobante(usp_consultarestadocorreocomprobante.ruc, usp_consultarestadocorreocomprobante.tipocomprobante),
        usp_consultarestadocorreocomprobante.serie, usp_consultarestadocorreocomprobante.numero);
BEGIN
    OPEN resultado FOR
        SELECT CASE WHEN vidcomprobante IS NULL THEN 9 ELSE 0 END AS "Codigo",
               CASE WHEN vidcomprobante IS NULL THEN 'El comprobante no se encuentra registrado.'
                    ELSE 'Consulta realizada correctamente.' END::varchar AS "Descripcion";

    OPEN correos FOR
        SELECT v.de::varchar AS "De", v.para::varchar AS "Para", v.asunto::varchar AS "Asunto",
               v.fecharegistro AS "FechaRegistro", v.fechaenvio AS "FechaEnvio", v.estado AS "Estado",
               v.mensajecancelacion::varchar AS "MensajeCancelacion", v.tipocorreo::varchar AS "TipoCorreo"
        FROM correo.vcorreo v
        WHERE v.idcomprobante = vidcomprobante
        ORDER BY v.idcorreo;
END;
$$;

-- ADCorreoReenvio.RegistrarCorreoReenvio: registra el reenvio (correo 'REENVIO' pendiente) del
-- comprobante; De y, si no se envia, Asunto los del ultimo correo del comprobante. Sin fila es que se
-- registro; si no, una fila (Codigo texto, Descripcion): 19 el comprobante no esta registrado.
CREATE OR REPLACE FUNCTION correo.registrarreenvio(
    ruc varchar DEFAULT '',
    rucreceptor varchar DEFAULT '',
    tipocomprobante varchar DEFAULT '',
    aplicacion varchar DEFAULT '',
    serie varchar DEFAULT '',
    numero varchar DEFAULT '',
    asunto varchar DEFAULT '',
    correo varchar DEFAULT '',
    correocc varchar DEFAULT '',
    correocco varchar DEFAULT '',
    codigoplantilla varchar DEFAULT 'EST')
RETURNS TABLE ("Codigo" varchar, "Descripcion" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vidcomprobante integer := facturacion.fn_adjunto_comprobante(registrarreenvio.ruc,
        facturacion.fn_adjunto_tipocomprobante(registrarreenvio.ruc, registrarreenvio.tipocomprobante),
        registrarreenvio.serie, registrarreenvio.numero);
BEGIN
    IF vidcomprobante IS NULL THEN
        RETURN QUERY SELECT '19'::varchar, ('El comprobante ' || coalesce(registrarreenvio.tipocomprobante, '') || '-'
                                           || coalesce(registrarreenvio.serie, '') || '-' || coalesce(registrarreenvio.numero, '')
                                           || ' no se encuentra registrado.')::varchar;
        RETURN;
    END IF;

    INSERT INTO correo.correo (idcomprobante, tipocorreo, de, para, correocc, correocco, asunto,
                               codigoplantilla, aplicacion, rucreceptor, estado)
    SELECT vidcomprobante, 'REENVIO',
           coalesce(u.de, ''), rtrim(registrarreenvio.correo), coalesce(rtrim(registrarreenvio.correocc), ''),
           coalesce(rtrim(registrarreenvio.correocco), ''),
           coalesce(nullif(rtrim(registrarreenvio.asunto), ''), u.asunto, ''),
           coalesce(nullif(rtrim(registrarreenvio.codigoplantilla), ''), 'EST'),
           coalesce(registrarreenvio.aplicacion, ''), coalesce(rtrim(registrarreenvio.rucreceptor), ''), 1
    FROM (SELECT 1) x
    LEFT JOIN LATERAL (SELECT r.de, r.asunto FROM correo.correo r
                       WHERE r.idcomprobante = vidcomprobante ORDER BY r.idcorreo DESC LIMIT 1) u ON true;
END;
$$;

-----------------------------------------------------------------------------------------------
-- Configuracion de adjuntos de la empresa de 02_seed.sql
-----------------------------------------------------------------------------------------------
INSERT INTO facturacion.adjuntoempresa (idempresa, habilitado, tamaniomb) VALUES (1, true, 5);
INSERT INTO facturacion.adjuntotipocomprobante (idempresa, tipocomprobante) VALUES
    (1, '01'), (1, '03'), (1, '07'), (1, '08');
INSERT INTO facturacion.adjuntoextension (idempresa, extension) VALUES
    (1, 'pdf'), (1, 'txt'), (1, 'xml'), (1, 'zip'), (1, 'jpg'), (1, 'png'),
    (1, 'doc'), (1, 'docx'), (1, 'xls'), (1, 'xlsx');
