-- Procedimientos de las consultas de comprobantes, resumenes y bajas (ConsultarXMLComprobante,
-- ConsultarRespuestaComprobante/Resumen, ConfirmarRespuestaComprobante/Resumen, Obtener_XML,
-- Obtener_PDF, Obtener_ResultadosComprobante, ConsultarInformacionComprobante,
-- ConsultarComprobanteIndividual, ConsultarComprobanteResumen, ConsultaDetalleEstadosComprobante),
-- con la convencion de 10_comun.sql. Leen lo que guardan el registro (20_registrar.sql: comprobante,
-- comprobantexml y su seguimiento 'CP'), los resumenes y las bajas (22_resumen_baja.sql:
-- consolidado, numeradosnoemitidos, controlanulacion y sus seguimientos 'RC'/'RA') y el otorgamiento y
-- los estados ante el receptor (21_respuestas.sql: fechaotorgamiento, comprobanteestado; de ahi tambien
-- Facturacion.usp_SeguimientoErrores_lst, que ConsultarComprobanteIndividual usa).
-- Las respuestas de SUNAT (facturacion.seguimiento.respuesta ... archivorespuesta y
-- facturacion.seguimientoerror) las escribe el programa que envia a SUNAT, no un metodo web:
--   respuesta NULL sin respuesta, 0 aceptado, otro valor rechazado (con sus errores);
--   archivorespuesta: el CDR tal como llega (zip con R-<nombre>.xml) o, si no es un zip, el XML de la
--   respuesta; enviado '0' sin enviar, '1' enviado, 'C' en reintento.
-- Numeros comparados sin ceros a la izquierda y series sin distinguir mayusculas.

-----------------------------------------------------------------------------------------------
-- Datos que ningun registro de estos trabajos trae y que las consultas leen
-----------------------------------------------------------------------------------------------

-- Ultima entrega del XML al cliente (usp_ObtencionXML_upd)
ALTER TABLE facturacion.seguimiento ADD COLUMN IF NOT EXISTS fechaobtencionxml timestamp;

-- Representacion impresa (PDF) de un comprobante, la que genera el programa de impresion
CREATE TABLE IF NOT EXISTS facturacion.comprobanterepresentacion (
    idcomprobante         integer PRIMARY KEY REFERENCES facturacion.comprobante (idcomprobante),
    nombrearchivo         varchar(100) NOT NULL,
    archivorepresentacion bytea        NOT NULL,
    fecharegistro         timestamp    NOT NULL DEFAULT now()
);

-- XML ('01') y PDF ('02') de los comprobantes que los proveedores emitieron a la empresa
-- (facturacionproveedor.comprobante de 21_respuestas.sql)
CREATE TABLE IF NOT EXISTS facturacionproveedor.comprobantearchivo (
    idcomprobante       integer      NOT NULL REFERENCES facturacionproveedor.comprobante (idcomprobante),
    tipo_archivo        varchar(2)   NOT NULL,
    nombrearchivo       varchar(100) NOT NULL,
    archivo             bytea        NOT NULL,
    fecharegistro       timestamp    NOT NULL DEFAULT now(),
    PRIMARY KEY (idcomprobante, tipo_archivo)
);

-----------------------------------------------------------------------------------------------
-- Comunes de este archivo
-----------------------------------------------------------------------------------------------

-- Id del comprobante de la empresa (tipo del catalogo, serie, numero)
CREATE OR REPLACE FUNCTION facturacion.fn_consulta_comprobante(pidempresa integer, ptipo varchar, pserie varchar, pnumero varchar)
RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT c.idcomprobante
    FROM facturacion.comprobante c
    WHERE c.idempresa = pidempresa
      AND c.tipocomprobante = upper(rtrim(ptipo))
      AND upper(c.serie) = upper(rtrim(pserie))
      AND ltrim(c.numero, '0') = ltrim(rtrim(pnumero), '0')
    ORDER BY c.idcomprobante DESC
    LIMIT 1;
$$;

-- El tipo de comprobante que envia la empresa (su equivalencia o el codigo del catalogo)
CREATE OR REPLACE FUNCTION facturacion.fn_consulta_tipo(pruc varchar, ptipo varchar)
RETURNS varchar
LANGUAGE sql STABLE AS $$
    SELECT coalesce(maestro.fn_equivalencia('TipoComprobante', ptipo, pruc), upper(rtrim(ptipo)));
$$;

-- Ultimo seguimiento de envio ('CP') del comprobante
CREATE OR REPLACE FUNCTION facturacion.fn_consulta_seguimiento(pidcomprobante integer)
RETURNS bigint
LANGUAGE sql STABLE AS $$
    SELECT max(s.idseguimiento) FROM facturacion.seguimiento s
    WHERE s.idcomprobante = pidcomprobante AND s.tipo = 'CP';
$$;

-- Comunicacion de baja (RA) registrada que incluye el comprobante y que SUNAT no rechazo
CREATE OR REPLACE FUNCTION facturacion.fn_consulta_baja(pidempresa integer, ptipo varchar, pserie varchar, pnumero varchar)
RETURNS bigint
LANGUAGE sql STABLE AS $$
    SELECT max(n.idnumeradosnoemitidos)
    FROM facturacion.numeradosnoemitidos n
    JOIN facturacion.numeradosnoemitidosdetalle d ON d.idnumeradosnoemitidos = n.idnumeradosnoemitidos
    WHERE n.idempresa = pidempresa
      AND d.codigotipodocumento = ptipo
      AND upper(d.serie) = upper(pserie)
      AND ltrim(d.numero, '0') = ltrim(pnumero, '0')
      AND coalesce((SELECT s.respuesta FROM facturacion.seguimiento s
                    WHERE s.idnumeradosnoemitidos = n.idnumeradosnoemitidos AND s.tipo = 'RA'
                    ORDER BY s.idseguimiento DESC LIMIT 1), 0) = 0;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarXMLComprobante
-----------------------------------------------------------------------------------------------

-- ADConsultarXmlComprobante: 'XCE' el XML guardado; 'RCE' la respuesta de SUNAT (CodigoRespuesta
-- '-' sin respuesta, '2' la respuesta es XML plano, otro valor es un zip con R-<NombreArchivo>).
CREATE OR REPLACE FUNCTION facturacion.usp_consultarrespuestacomprobante_sunat_lst(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    tipoconsulta varchar DEFAULT NULL)
RETURNS TABLE ("NombreArchivo" varchar, "Archivo" bytea, "CodigoRespuesta" varchar, "DescripcionRespuesta" varchar)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    vidcomprobante integer;
BEGIN
    SELECT facturacion.fn_consulta_comprobante(e.idempresa, usp_consultarrespuestacomprobante_sunat_lst.tipocomprobante,
                                               usp_consultarrespuestacomprobante_sunat_lst.serie,
                                               usp_consultarrespuestacomprobante_sunat_lst.numero)
    INTO vidcomprobante
    FROM maestro.empresa e WHERE e.ruc = rtrim(usp_consultarrespuestacomprobante_sunat_lst.ruc);
    IF vidcomprobante IS NULL THEN
        RETURN;
    END IF;

    RETURN QUERY
    SELECT x.nombrearchivoxml,
           CASE WHEN upper(rtrim(usp_consultarrespuestacomprobante_sunat_lst.tipoconsulta)) = 'RCE'
                THEN s.archivorespuesta ELSE x.archivoxml END,
           (CASE WHEN s.respuesta IS NULL THEN '-'
                 WHEN substring(s.archivorespuesta FROM 1 FOR 2) = '\x504b'::bytea THEN s.respuesta::varchar
                 ELSE '2' END)::varchar,
           coalesce(s.descripcionrespuesta, 'El comprobante aun no tiene respuesta de SUNAT')::varchar
    FROM facturacion.comprobantexml x
    LEFT JOIN facturacion.seguimiento s ON s.idseguimiento = facturacion.fn_consulta_seguimiento(vidcomprobante)
    WHERE x.idcomprobante = vidcomprobante;
END;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarRespuestaComprobante / ConfirmarRespuestaComprobante
-----------------------------------------------------------------------------------------------

-- ADConsultarRespuestaComprobante.ConsultaRespuestaComprobante: las respuestas de SUNAT de
-- comprobantes aun no confirmadas, las mas antiguas primero, hasta @cantidadComprobante.
CREATE OR REPLACE FUNCTION facturacion.usp_consultarrespuestacomprobante_lst(
    rucempresa varchar DEFAULT NULL,
    cantidadcomprobante integer DEFAULT 0)
RETURNS TABLE ("IdSeguimiento" bigint, "TipoComprobante" varchar, "Serie" varchar, "Numero" varchar,
               "IdComprobanteCliente" integer, "FechaRespuesta" timestamp, "Respuesta" integer,
               "DescripcionRespuesta" varchar)
LANGUAGE sql STABLE AS $$
    SELECT s.idseguimiento, c.tipocomprobante, c.serie, c.numero, coalesce(c.idcomprobantecliente, 0),
           s.fecharespuesta, s.respuesta, coalesce(s.descripcionrespuesta, '')::varchar
    FROM facturacion.seguimiento s
    JOIN facturacion.comprobante c ON c.idcomprobante = s.idcomprobante
    JOIN maestro.empresa e ON e.idempresa = c.idempresa
    WHERE e.ruc = rtrim(usp_consultarrespuestacomprobante_lst.rucempresa)
      AND s.tipo = 'CP' AND s.respuesta IS NOT NULL AND s.fecharespuesta IS NOT NULL AND NOT s.confirmado
    ORDER BY s.fecharespuesta, s.idseguimiento
    LIMIT greatest(coalesce(usp_consultarrespuestacomprobante_lst.cantidadcomprobante, 0), 0);
$$;

-- ADConsultarRespuestaComprobante.ListarCatalogoErroresSunat: los errores de una respuesta
CREATE OR REPLACE FUNCTION facturacion.usp_obtenererroressunatcomprobante_lst(
    idseguimiento bigint DEFAULT NULL)
RETURNS TABLE ("DescripcionError" varchar)
LANGUAGE sql STABLE AS $$
    SELECT r.descripcionerror
    FROM facturacion.seguimientoerror r
    WHERE r.idseguimiento = usp_obtenererroressunatcomprobante_lst.idseguimiento
    ORDER BY r.idseguimientoerror;
$$;

-- ADConfirmarRespuestaComprobante: marca como recibida la respuesta del comprobante. @ID: el
-- seguimiento confirmado; -1 el comprobante no existe (o no tiene respuesta), -2 ya se confirmo.
-- Con @ActivoTipoComprobante 1 el tipo es la equivalencia de la empresa.
CREATE OR REPLACE FUNCTION facturacion.usp_confirmarrespuestacomprobante_upd(
    idempresa integer DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero integer DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    activotipocomprobante integer DEFAULT 0,
    INOUT id integer DEFAULT NULL)
LANGUAGE plpgsql AS $$
DECLARE
    vtipo varchar := upper(rtrim(usp_confirmarrespuestacomprobante_upd.tipocomprobante));
    vidcomprobante integer;
    vidseguimiento bigint;
BEGIN
    IF coalesce(usp_confirmarrespuestacomprobante_upd.activotipocomprobante, 0) = 1 THEN
        SELECT q.codigo INTO vtipo FROM maestro.equivalencia q
        WHERE q.idempresa = usp_confirmarrespuestacomprobante_upd.idempresa AND q.maestro = 'TipoComprobante'
          AND upper(q.equivalencia) = vtipo;
    END IF;

    vidcomprobante := facturacion.fn_consulta_comprobante(usp_confirmarrespuestacomprobante_upd.idempresa, vtipo,
                          usp_confirmarrespuestacomprobante_upd.serie, usp_confirmarrespuestacomprobante_upd.numero::varchar);
    SELECT max(s.idseguimiento) INTO vidseguimiento FROM facturacion.seguimiento s
    WHERE s.idcomprobante = vidcomprobante AND s.tipo = 'CP' AND s.respuesta IS NOT NULL;
    IF vidseguimiento IS NULL THEN
        id := -1; RETURN;
    END IF;

    UPDATE facturacion.seguimiento s SET confirmado = true, fechaconfirmacion = now()
    WHERE s.idcomprobante = vidcomprobante AND s.tipo = 'CP' AND s.respuesta IS NOT NULL AND NOT s.confirmado;
    IF NOT FOUND THEN
        id := -2; RETURN;
    END IF;
    id := vidseguimiento;
END;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarRespuestaResumen / ConfirmarRespuestaResumen
-----------------------------------------------------------------------------------------------

-- Nombre de un resumen o baja: su archivo sin ".xml" (<ruc>-RC-<fecha>-<n>, <ruc>-RA-<fecha>-<n>)
CREATE OR REPLACE FUNCTION facturacion.fn_consulta_nombreresumen(pnombrearchivoxml varchar)
RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$
    SELECT regexp_replace(coalesce(pnombrearchivoxml, ''), '\.xml$', '', 'i');
$$;

-- ADConsultarRespuestaResumen.ConsultarRespuestaResumen: respuestas de resumenes diarios (RC) y
-- comunicaciones de baja (RA) aun no confirmadas, las mas antiguas primero, hasta @cantidadResumen.
CREATE OR REPLACE FUNCTION facturacion.usp_consultarrespuestaresumen_lst(
    idempresa varchar DEFAULT NULL,
    cantidadresumen integer DEFAULT 0)
RETURNS TABLE ("Nombre" varchar, "FechaEmision" timestamp, "FechaRespuesta" timestamp,
               "IdComprobanteCliente" integer, "TipoResumen" varchar, "IdSeguimiento" bigint,
               "Respuesta" integer, "DescripcionRespuesta" varchar)
LANGUAGE sql STABLE AS $$
    SELECT facturacion.fn_consulta_nombreresumen(s.nombrearchivoxml),
           coalesce(r.fechaemision, n.fechaemision::timestamp), s.fecharespuesta,
           CASE WHEN s.tipo = 'RA' THEN coalesce(n.idcliente, 0)
                WHEN r.idconsolidadocliente ~ '^\s*-?[0-9]{1,9}\s*$' THEN trim(r.idconsolidadocliente)::integer
                ELSE 0 END,
           s.tipo, s.idseguimiento, s.respuesta, coalesce(s.descripcionrespuesta, '')::varchar
    FROM facturacion.seguimiento s
    LEFT JOIN facturacion.consolidado r ON r.idconsolidado = s.idconsolidado
    LEFT JOIN facturacion.numeradosnoemitidos n ON n.idnumeradosnoemitidos = s.idnumeradosnoemitidos
    WHERE s.idempresa::varchar = rtrim(usp_consultarrespuestaresumen_lst.idempresa)
      AND s.tipo IN ('RC', 'RA') AND s.fecharespuesta IS NOT NULL AND NOT s.confirmado
      AND coalesce(r.fechaemision, n.fechaemision) IS NOT NULL
    ORDER BY s.fecharespuesta, s.idseguimiento
    LIMIT greatest(coalesce(usp_consultarrespuestaresumen_lst.cantidadresumen, 0), 0);
$$;

-- ADConsultarRespuestaResumen.ListarCatalogoErroresSunat: los errores de una respuesta
CREATE OR REPLACE FUNCTION facturacion.usp_obtenererroressunatresumen_lst(
    idseguimiento bigint DEFAULT NULL,
    codigorespuesta integer DEFAULT NULL,
    nombreresumen varchar DEFAULT NULL)
RETURNS TABLE ("DescripcionError" varchar)
LANGUAGE sql STABLE AS $$
    SELECT r.descripcionerror
    FROM facturacion.seguimientoerror r
    WHERE r.idseguimiento = usp_obtenererroressunatresumen_lst.idseguimiento
    ORDER BY r.idseguimientoerror;
$$;

-- ADConfirmarRespuestaResumen.ConfirmarRespuestaResumen: marca como recibida la respuesta del
-- resumen @codigo (su nombre). @ID: el seguimiento confirmado; -2 el resumen diario no existe (o no
-- tiene respuesta), -3 ya se confirmo; con @TipoResumen 'RA', -4 y -5 para la comunicacion de baja.
CREATE OR REPLACE FUNCTION facturacion.usp_confirmarrespuestaresumen_upd(
    idempresa varchar DEFAULT NULL,
    codigo varchar DEFAULT NULL,
    tiporesumen varchar DEFAULT NULL,
    idcomprobantecliente integer DEFAULT 0,
    INOUT id integer DEFAULT NULL)
LANGUAGE plpgsql AS $$
DECLARE
    vtipo varchar := CASE WHEN upper(rtrim(usp_confirmarrespuestaresumen_upd.tiporesumen)) = 'RA' THEN 'RA' ELSE 'RC' END;
    vidseguimiento bigint;
BEGIN
    SELECT max(s.idseguimiento) INTO vidseguimiento FROM facturacion.seguimiento s
    WHERE s.idempresa::varchar = rtrim(usp_confirmarrespuestaresumen_upd.idempresa) AND s.tipo = vtipo
      AND upper(facturacion.fn_consulta_nombreresumen(s.nombrearchivoxml)) = upper(rtrim(usp_confirmarrespuestaresumen_upd.codigo))
      AND s.fecharespuesta IS NOT NULL;
    IF vidseguimiento IS NULL THEN
        id := CASE vtipo WHEN 'RA' THEN -4 ELSE -2 END; RETURN;
    END IF;

    UPDATE facturacion.seguimiento s SET confirmado = true, fechaconfirmacion = now()
    WHERE s.idseguimiento = vidseguimiento AND NOT s.confirmado;
    IF NOT FOUND THEN
        id := CASE vtipo WHEN 'RA' THEN -5 ELSE -3 END; RETURN;
    END IF;
    id := vidseguimiento;
END;
$$;

-- ADConfirmarRespuestaResumen.ValidarResumenConfirmadoExistente (ExecuteScalar): el seguimiento
-- del resumen de ese nombre cuya respuesta ya se confirmo; 0 si no lo hay.
CREATE OR REPLACE FUNCTION facturacion.usp_validarresumenconsultadoexistente(
    nombreresumen varchar DEFAULT NULL,
    idresumencliente integer DEFAULT 0)
RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(s.idseguimiento), 0)::integer FROM facturacion.seguimiento s
    WHERE s.tipo IN ('RC', 'RA') AND s.confirmado
      AND upper(facturacion.fn_consulta_nombreresumen(s.nombrearchivoxml)) = upper(rtrim(usp_validarresumenconsultadoexistente.nombreresumen));
$$;

-----------------------------------------------------------------------------------------------
-- Obtener_XML / Obtener_PDF
-----------------------------------------------------------------------------------------------

-- ADComprobante.ListarXML: el XML guardado del comprobante. Encoding 'UTF' cuando el XML es
-- UTF-8 (con marca de orden de bytes o declarado asi); el codigo lo devuelve entonces con la marca.
CREATE OR REPLACE FUNCTION facturacion.usp_obtenerlistarxml_lst(
    idempresa integer DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL)
RETURNS TABLE ("NombreArchivoXML" varchar, "ArchivoXML" bytea, "Encoding" varchar)
LANGUAGE sql STABLE AS $$
    SELECT x.nombrearchivoxml, x.archivoxml,
           (CASE WHEN substring(x.archivoxml FROM 1 FOR 3) = '\xefbbbf'::bytea
                   OR encode(substring(x.archivoxml FROM 1 FOR 100), 'escape') ~* 'encoding=.utf-8'
                 THEN 'UTF' ELSE 'ISO' END)::varchar
    FROM facturacion.comprobantexml x
    WHERE x.idcomprobante = facturacion.fn_consulta_comprobante(usp_obtenerlistarxml_lst.idempresa,
              usp_obtenerlistarxml_lst.tipocomprobante, usp_obtenerlistarxml_lst.serie, usp_obtenerlistarxml_lst.numero)
      AND x.archivoxml IS NOT NULL;
$$;

-- ADComprobante.ActualizarObtencionXML: anota la entrega del XML en el seguimiento
CREATE OR REPLACE FUNCTION facturacion.usp_obtencionxml_upd(
    idseguimiento integer DEFAULT NULL,
    OUT rows_affected integer)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE facturacion.seguimiento s SET fechaobtencionxml = now()
    WHERE s.idseguimiento = usp_obtencionxml_upd.idseguimiento;
    GET DIAGNOSTICS rows_affected = ROW_COUNT;
END;
$$;

-- ADComprobante.ObtenerIdComprobante (@Serie llega cortada a 4 y @Numero a 8)
CREATE OR REPLACE FUNCTION facturacion.usp_obteneridcomprobante_lst(
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    idempresa integer DEFAULT NULL)
RETURNS TABLE ("IdComprobante" integer)
LANGUAGE sql STABLE AS $$
    SELECT c.idcomprobante FROM facturacion.comprobante c
    WHERE c.idcomprobante = facturacion.fn_consulta_comprobante(usp_obteneridcomprobante_lst.idempresa,
              usp_obteneridcomprobante_lst.tipocomprobante, usp_obteneridcomprobante_lst.serie, usp_obteneridcomprobante_lst.numero);
$$;

-- ADComprobante.ObternerPDF: la representacion impresa del comprobante (@TipoComprobante 'CO');
-- IdSeguimiento es el de su envio y TipoComprobante el del comprobante.
CREATE OR REPLACE FUNCTION facturacion.usp_comprobanteobtenerrepresentacion_lst(
    idcomprobante integer DEFAULT NULL,
    tipocomprobante varchar DEFAULT 'CO',
    tipoobtencion integer DEFAULT 0)
RETURNS TABLE ("NombreArchivo" varchar, "IdSeguimiento" bigint, "TipoComprobante" varchar, "ArchivoRepresentacion" bytea)
LANGUAGE sql STABLE AS $$
    SELECT p.nombrearchivo, coalesce(facturacion.fn_consulta_seguimiento(c.idcomprobante), 0),
           c.tipocomprobante, p.archivorepresentacion
    FROM facturacion.comprobanterepresentacion p
    JOIN facturacion.comprobante c ON c.idcomprobante = p.idcomprobante
    WHERE p.idcomprobante = usp_comprobanteobtenerrepresentacion_lst.idcomprobante
      AND upper(rtrim(usp_comprobanteobtenerrepresentacion_lst.tipocomprobante)) = 'CO';
$$;

-- ADComprobante.ObternerPDF_XML_Proveedor: XML ('01') o PDF ('02') de un comprobante recibido de un
-- proveedor; @ruc_emisor es el RUC con que se autentica la empresa que lo recibio.
CREATE OR REPLACE FUNCTION facturacionproveedor.usp_mostrar_pdf(
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    ruc_emisor varchar DEFAULT NULL,
    tipo_archivo varchar DEFAULT NULL)
RETURNS TABLE ("NombreArchivo" varchar, "Archivo" bytea)
LANGUAGE sql STABLE AS $$
    SELECT a.nombrearchivo, a.archivo
    FROM facturacionproveedor.comprobantearchivo a
    JOIN facturacionproveedor.comprobante p ON p.idcomprobante = a.idcomprobante
    JOIN maestro.empresa e ON e.idempresa = p.idempresa
    WHERE e.ruc = rtrim(usp_mostrar_pdf.ruc_emisor)
      AND p.tipocomprobante = upper(rtrim(usp_mostrar_pdf.tipocomprobante))
      AND upper(p.serie) = upper(rtrim(usp_mostrar_pdf.serie))
      AND ltrim(p.numero, '0') = ltrim(rtrim(usp_mostrar_pdf.numero), '0')
      AND a.tipo_archivo = rtrim(usp_mostrar_pdf.tipo_archivo)
    ORDER BY p.idcomprobante DESC
    LIMIT 1;
$$;

-----------------------------------------------------------------------------------------------
-- Obtener_ResultadosComprobante
-----------------------------------------------------------------------------------------------

-- ADComprobante.Obtener_EstadoComprobante: Otorgado '1' con FechaOtorgado (texto ISO), Rechazo
-- '1' si el receptor lo rechazo (facturacion.comprobanteestado de 21_respuestas.sql), CDR la
-- descripcion de la respuesta de SUNAT ('' sin respuesta), RsptAnulacion '1' si una comunicacion de
-- baja lo incluye.
CREATE OR REPLACE FUNCTION facturacion.usp_obtener_estadocomprobante(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL)
RETURNS TABLE ("Otorgado" varchar, "FechaOtorgado" varchar, "Rechazo" varchar, "CDR" varchar, "RsptAnulacion" varchar)
LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN QUERY
    SELECT (CASE WHEN c.fechaotorgamiento IS NOT NULL THEN '1' ELSE '0' END)::varchar,
           coalesce(to_char(c.fechaotorgamiento, 'YYYY-MM-DD HH24:MI:SS'), '')::varchar,
           (CASE WHEN coalesce(x.rechazo, false) THEN '1' ELSE '0' END)::varchar,
           (CASE WHEN s.respuesta IS NULL THEN '' ELSE coalesce(s.descripcionrespuesta, '') END)::varchar,
           (CASE WHEN facturacion.fn_consulta_baja(c.idempresa, c.tipocomprobante, c.serie, c.numero) IS NULL
                 THEN '0' ELSE '1' END)::varchar
    FROM maestro.empresa e
    JOIN facturacion.comprobante c
      ON c.idcomprobante = facturacion.fn_consulta_comprobante(e.idempresa, usp_obtener_estadocomprobante.tipocomprobante,
                                                               usp_obtener_estadocomprobante.serie, usp_obtener_estadocomprobante.numero)
    LEFT JOIN facturacion.comprobanteestado x ON x.idcomprobante = c.idcomprobante
    LEFT JOIN facturacion.seguimiento s ON s.idseguimiento = facturacion.fn_consulta_seguimiento(c.idcomprobante)
    WHERE e.ruc = rtrim(usp_obtener_estadocomprobante.ruc);
END;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarInformacionComprobante
-----------------------------------------------------------------------------------------------

-- ADComprobante.ConsultarEstadoComprobante: los datos del codigo de barras y el hash que guardo
-- el registro, y si la empresa lo dibuja como QR.
CREATE OR REPLACE FUNCTION facturacion.usp_obtener_hash_barra(
    idempresa integer DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL)
RETURNS TABLE ("GeneraCodigoQR" boolean, "codigodebarras" text, "valorhash" text)
LANGUAGE sql STABLE AS $$
    SELECT e.generacodigoqr, coalesce(c.codigodebarras, ''), coalesce(c.valorhash, '')
    FROM facturacion.comprobante c
    JOIN maestro.empresa e ON e.idempresa = c.idempresa
    WHERE c.idcomprobante = facturacion.fn_consulta_comprobante(usp_obtener_hash_barra.idempresa,
              usp_obtener_hash_barra.tipocomprobante, usp_obtener_hash_barra.serie, usp_obtener_hash_barra.numero);
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarComprobanteIndividual
-----------------------------------------------------------------------------------------------

-- ADConsultacomprobanteIndividual.ListarComprobantesindividual, por @ComprobanteFlag:
--   1 comprobante (tipo, serie, numero), 2 resumen diario (fecha de emision e id del cliente),
--   3 comunicacion de baja (fecha de emision de los comprobantes e id del cliente).
-- Respuesta: la de SUNAT (0 aceptado, otro valor rechazado, con sus errores), 2 sin respuesta aun,
-- 3 comprobante dado de baja; un resumen o una baja rechazados responden 1, como lo lee LPMetodos.7.
-- Fecha: la de la respuesta, de la baja o del registro. IdSeguimiento -1 sin seguimiento.
-- Reintento 'C' cuando el envio esta en reintento.
CREATE OR REPLACE FUNCTION facturacion.usp_consultacomprobanteindividual(
    idempresa varchar DEFAULT NULL,
    comprobanteflag integer DEFAULT NULL,
    tipocomprobante varchar DEFAULT '',
    serie varchar DEFAULT '',
    numero varchar DEFAULT '',
    fechaemision timestamp DEFAULT NULL,
    idcliente integer DEFAULT 0,
    idpuntoventa integer DEFAULT 0)
RETURNS TABLE ("Respuesta" varchar, "DescripcionRespuesta" varchar, "Fecha" timestamp,
               "IdSeguimiento" bigint, "Reintento" varchar)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    vidempresa integer := CASE WHEN rtrim(usp_consultacomprobanteindividual.idempresa) ~ '^[0-9]{1,9}$'
                               THEN rtrim(usp_consultacomprobanteindividual.idempresa)::integer END;
    vidcomprobante integer;
    vidbaja bigint;
BEGIN
    IF usp_consultacomprobanteindividual.comprobanteflag = 1 THEN
        vidcomprobante := facturacion.fn_consulta_comprobante(vidempresa, usp_consultacomprobanteindividual.tipocomprobante,
                              usp_consultacomprobanteindividual.serie, usp_consultacomprobanteindividual.numero);
        IF vidcomprobante IS NULL THEN
            RETURN;
        END IF;
        SELECT max(n.idnumeradosnoemitidos) INTO vidbaja
        FROM facturacion.comprobante c
        JOIN facturacion.numeradosnoemitidos n
          ON n.idnumeradosnoemitidos = facturacion.fn_consulta_baja(c.idempresa, c.tipocomprobante, c.serie, c.numero)
        WHERE c.idcomprobante = vidcomprobante;

        RETURN QUERY
        SELECT (CASE WHEN vidbaja IS NOT NULL THEN '3'
                     WHEN s.respuesta IS NULL THEN '2'
                     ELSE s.respuesta::varchar END)::varchar,
               (CASE WHEN vidbaja IS NOT NULL
                     THEN 'Comprobante dado de baja en la comunicacion ' || n.codigocomunicadobaja
                     WHEN s.respuesta IS NULL AND coalesce(s.enviado, '0') = '0' THEN 'Comprobante pendiente de envio a SUNAT'
                     WHEN s.respuesta IS NULL THEN 'Comprobante enviado, pendiente de respuesta de SUNAT'
                     ELSE coalesce(s.descripcionrespuesta, '') END)::varchar,
               coalesce(CASE WHEN vidbaja IS NOT NULL THEN n.fecharegistro END, s.fecharespuesta, s.fechaenvio, c.fecharegistro),
               coalesce(s.idseguimiento, -1),
               coalesce(s.enviado, '')::varchar
        FROM facturacion.comprobante c
        LEFT JOIN facturacion.seguimiento s ON s.idseguimiento = facturacion.fn_consulta_seguimiento(c.idcomprobante)
        LEFT JOIN facturacion.numeradosnoemitidos n ON n.idnumeradosnoemitidos = vidbaja
        WHERE c.idcomprobante = vidcomprobante;

    ELSIF usp_consultacomprobanteindividual.comprobanteflag = 2 THEN
        RETURN QUERY
        SELECT (CASE WHEN s.respuesta IS NULL THEN '2' WHEN s.respuesta = 0 THEN '0' ELSE '1' END)::varchar,
               (CASE WHEN s.respuesta IS NULL THEN 'Resumen diario ' || r.codigogenerado || ' pendiente de respuesta de SUNAT'
                     ELSE coalesce(s.descripcionrespuesta, '') END)::varchar,
               coalesce(s.fecharespuesta, s.fechaenvio, r.fecharegistro),
               coalesce(s.idseguimiento, -1),
               coalesce(s.enviado, '')::varchar
        FROM facturacion.consolidado r
        LEFT JOIN facturacion.seguimiento s
          ON s.idseguimiento = (SELECT max(t.idseguimiento) FROM facturacion.seguimiento t
                                WHERE t.idconsolidado = r.idconsolidado AND t.tipo = 'RC')
        WHERE r.idempresa = vidempresa
          AND r.fechaemision::date = usp_consultacomprobanteindividual.fechaemision::date
          AND rtrim(r.idconsolidadocliente) = usp_consultacomprobanteindividual.idcliente::varchar
        ORDER BY r.idconsolidado DESC
        LIMIT 1;

    ELSIF usp_consultacomprobanteindividual.comprobanteflag = 3 THEN
        RETURN QUERY
        SELECT (CASE WHEN s.respuesta IS NULL THEN '2' WHEN s.respuesta = 0 THEN '0' ELSE '1' END)::varchar,
               (CASE WHEN s.respuesta IS NULL THEN 'Comunicacion de baja ' || n.codigocomunicadobaja || ' pendiente de respuesta de SUNAT'
                     ELSE coalesce(s.descripcionrespuesta, '') END)::varchar,
               coalesce(s.fecharespuesta, s.fechaenvio, n.fecharegistro),
               coalesce(s.idseguimiento, -1),
               coalesce(s.enviado, '')::varchar
        FROM facturacion.numeradosnoemitidos n
        LEFT JOIN facturacion.seguimiento s
          ON s.idseguimiento = (SELECT max(t.idseguimiento) FROM facturacion.seguimiento t
                                WHERE t.idnumeradosnoemitidos = n.idnumeradosnoemitidos AND t.tipo = 'RA')
        WHERE n.idempresa = vidempresa
          AND n.fechaemision = usp_consultacomprobanteindividual.fechaemision::date
          AND n.idcliente = usp_consultacomprobanteindividual.idcliente
        ORDER BY n.idnumeradosnoemitidos DESC
        LIMIT 1;
    END IF;
END;
$$;

-- ADRespuesta.ListaErrores: Facturacion.usp_SeguimientoErrores_lst de 21_respuestas.sql

-- ADRespuesta.ListaReintento: los motivos anotados en el seguimiento que esta en reintento
CREATE OR REPLACE FUNCTION facturacion.usplistamotivoreintento(
    idseguimiento integer DEFAULT NULL)
RETURNS TABLE ("DescripcionProceso" varchar)
LANGUAGE sql STABLE AS $$
    SELECT r.descripcionerror
    FROM facturacion.seguimientoerror r
    JOIN facturacion.seguimiento s ON s.idseguimiento = r.idseguimiento
    WHERE r.idseguimiento = usplistamotivoreintento.idseguimiento AND s.enviado = 'C'
    ORDER BY r.idseguimientoerror;
$$;

-- ADComprobante.VerificarSolicitudDeAnulacion (ExecuteScalar): boletas de la solicitud de baja
-- @idCliente que esperan el resumen diario de anulacion (facturacion.controlanulacion); 0 ninguna.
CREATE OR REPLACE FUNCTION facturacion.usp_verificarsolicituddeanulacion(
    idempresa integer DEFAULT NULL,
    idcliente integer DEFAULT NULL)
RETURNS integer
LANGUAGE sql STABLE AS $$
    SELECT count(*)::integer FROM facturacion.controlanulacion a
    WHERE a.idempresa = usp_verificarsolicituddeanulacion.idempresa
      AND a.idcliente = usp_verificarsolicituddeanulacion.idcliente;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultarComprobanteResumen
-----------------------------------------------------------------------------------------------

-- ADConsultaUltimoResumen: primer resultado Codigo (0 = hallado; 11 la boleta no esta en ningun
-- resumen diario), Descripcion y Estado de la boleta en su resumen (P registrado sin enviar,
-- E enviado sin respuesta, A aceptado, R rechazado); segundo, el ultimo resumen que la incluye.
CREATE OR REPLACE FUNCTION facturacion.usp_consultarresumendiario(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    OUT estado refcursor,
    OUT resumen refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vtipo varchar := facturacion.fn_consulta_tipo(usp_consultarresumendiario.ruc, usp_consultarresumendiario.tipocomprobante);
    vnumero integer := CASE WHEN rtrim(usp_consultarresumendiario.numero) ~ '^[0-9]{1,9}$'
                            THEN rtrim(usp_consultarresumendiario.numero)::integer END;
    vidconsolidado integer;
    vseg record;
BEGIN
    SELECT max(r.idconsolidado) INTO vidconsolidado
    FROM facturacion.consolidado r
    JOIN maestro.empresa e ON e.idempresa = r.idempresa
    JOIN facturacion.consolidadodetalle d ON d.idconsolidado = r.idconsolidado
    WHERE e.ruc = rtrim(usp_consultarresumendiario.ruc)
      AND d.tipodocumento = vtipo AND upper(d.serie) = upper(rtrim(usp_consultarresumendiario.serie))
      AND vnumero BETWEEN d.numeroinicial AND d.numerofinal;

    IF vidconsolidado IS NULL THEN
        OPEN estado FOR SELECT 11 AS "Codigo",
            ('El comprobante ' || coalesce(rtrim(usp_consultarresumendiario.serie), '') || '-'
             || coalesce(rtrim(usp_consultarresumendiario.numero), '')
             || ' no se encuentra incluido en ningun resumen diario.')::varchar AS "Descripcion",
            ''::varchar AS "Estado";
        OPEN resumen FOR SELECT NULL::varchar AS "CodigoGenerado" WHERE false;
        RETURN;
    END IF;

    SELECT s.* INTO vseg FROM facturacion.seguimiento s
    WHERE s.idseguimiento = (SELECT max(t.idseguimiento) FROM facturacion.seguimiento t
                             WHERE t.idconsolidado = vidconsolidado AND t.tipo = 'RC');

    OPEN estado FOR SELECT 0 AS "Codigo", 'Consulta realizada correctamente.'::varchar AS "Descripcion",
        (CASE WHEN vseg.respuesta = 0 THEN 'A'
              WHEN vseg.respuesta IS NOT NULL THEN 'R'
              WHEN coalesce(vseg.enviado, '0') = '0' THEN 'P'
              ELSE 'E' END)::varchar AS "Estado";
    OPEN resumen FOR
        SELECT r.codigogenerado AS "CodigoGenerado", r.fechaemision AS "FechaEmision",
               r.fechageneracion AS "FechaRegistro", vseg.respuesta AS "Respuesta",
               vseg.fecharespuesta AS "FechaRespuesta"
        FROM facturacion.consolidado r WHERE r.idconsolidado = vidconsolidado;
END;
$$;

-----------------------------------------------------------------------------------------------
-- ConsultaDetalleEstadosComprobante
-----------------------------------------------------------------------------------------------

-- AdConsultaEstadoComprobante.ConsultaDetalleEstadosComprobante, cuatro resultados:
--   1 Codigo (0 hallado, 10 no registrado) y Descripcion;
--   2 estados ante el receptor: otorgado (fechaotorgamiento), leido y rechazado con su motivo
--     (facturacion.comprobanteestado de 21_respuestas.sql);
--   3 estado de SUNAT (ACEPTADO, RECHAZADO, PENDIENTE), fecha y descripcion de la respuesta;
--   4 transmision: P registrado sin enviar, E enviado, B dado de baja, con la comunicacion de baja.
CREATE OR REPLACE FUNCTION facturacion.usp_consultarestadocomprobanteindividual(
    ruc varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    OUT resultado refcursor,
    OUT estadoce refcursor,
    OUT estadosunat refcursor,
    OUT transmision refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vidcomprobante integer;
    vidseguimiento bigint;
    vidbaja bigint;
BEGIN
    SELECT facturacion.fn_consulta_comprobante(e.idempresa,
               facturacion.fn_consulta_tipo(e.ruc, usp_consultarestadocomprobanteindividual.tipocomprobante),
               usp_consultarestadocomprobanteindividual.serie, usp_consultarestadocomprobanteindividual.numero)
    INTO vidcomprobante
    FROM maestro.empresa e WHERE e.ruc = rtrim(usp_consultarestadocomprobanteindividual.ruc);

    IF vidcomprobante IS NULL THEN
        OPEN resultado FOR SELECT 10 AS "Codigo",
            ('El comprobante ' || coalesce(rtrim(usp_consultarestadocomprobanteindividual.serie), '') || '-'
             || coalesce(rtrim(usp_consultarestadocomprobanteindividual.numero), '')
             || ' no se encuentra registrado.')::varchar AS "Descripcion";
        OPEN estadoce FOR SELECT NULL::boolean AS "ActivoOtorgado" WHERE false;
        OPEN estadosunat FOR SELECT NULL::varchar AS "EstadoSUNAT" WHERE false;
        OPEN transmision FOR SELECT NULL::varchar AS "Estado" WHERE false;
        RETURN;
    END IF;

    vidseguimiento := facturacion.fn_consulta_seguimiento(vidcomprobante);
    SELECT facturacion.fn_consulta_baja(c.idempresa, c.tipocomprobante, c.serie, c.numero) INTO vidbaja
    FROM facturacion.comprobante c WHERE c.idcomprobante = vidcomprobante;

    OPEN resultado FOR SELECT 0 AS "Codigo", 'Consulta realizada correctamente.'::varchar AS "Descripcion";

    OPEN estadoce FOR
        SELECT (c.fechaotorgamiento IS NOT NULL) AS "ActivoOtorgado", c.fechaotorgamiento AS "FechaOtorgado",
               coalesce(x.leido, false) AS "ActivoLeido", x.fechaleido AS "FechaLeido",
               coalesce(x.rechazo, false) AS "ActivoRechazo", x.fecharechazo AS "FechaRechazo",
               coalesce(x.textomotivo, '')::varchar AS "MotivoRechazo"
        FROM facturacion.comprobante c
        LEFT JOIN facturacion.comprobanteestado x ON x.idcomprobante = c.idcomprobante
        WHERE c.idcomprobante = vidcomprobante;

    OPEN estadosunat FOR
        SELECT (CASE WHEN s.respuesta IS NULL THEN 'PENDIENTE' WHEN s.respuesta = 0 THEN 'ACEPTADO'
                     ELSE 'RECHAZADO' END)::varchar AS "EstadoSUNAT",
               s.fecharespuesta AS "FechaRespuesta",
               coalesce(s.descripcionrespuesta, '')::varchar AS "DescripcionRespuesta"
        FROM (SELECT 1) x
        LEFT JOIN facturacion.seguimiento s ON s.idseguimiento = vidseguimiento;

    OPEN transmision FOR
        SELECT (CASE WHEN vidbaja IS NOT NULL THEN 'B'
                     WHEN coalesce(s.enviado, '0') = '0' THEN 'P'
                     ELSE 'E' END)::varchar AS "Estado",
               c.fecharegistro AS "FechaRegistro", s.fechaenvio AS "FechaEnvio", n.fecharegistro AS "FechaBaja",
               coalesce(n.codigocomunicadobaja, '')::varchar AS "CodigoComunicado",
               coalesce((SELECT d.motivobaja FROM facturacion.numeradosnoemitidosdetalle d
                         WHERE d.idnumeradosnoemitidos = vidbaja AND d.codigotipodocumento = c.tipocomprobante
                           AND upper(d.serie) = upper(c.serie) AND ltrim(d.numero, '0') = ltrim(c.numero, '0')
                         ORDER BY d.item LIMIT 1), '')::varchar AS "MotivoBaja"
        FROM facturacion.comprobante c
        LEFT JOIN facturacion.seguimiento s ON s.idseguimiento = vidseguimiento
        LEFT JOIN facturacion.numeradosnoemitidos n ON n.idnumeradosnoemitidos = vidbaja
        WHERE c.idcomprobante = vidcomprobante;
END;
$$;
