-- Procedimientos de las respuestas por fecha (RecepcionarRespuestas, RecepcionarRespuestaResumen),
-- de los comprobantes recibidos de proveedores (ConsultarComprobantesExternos) y de los estados
-- del comprobante (RegistrarOtorgamiento, ConsultarEstadoComprobante, ConfirmarEstadoComprobante).
-- Misma convencion que 10_comun.sql.
-- @Codigo de las peticiones por fecha (ENPeticionRpta.Codigo): el codigo no le da ningun
-- significado que se pueda leer; se recibe y no filtra.

-----------------------------------------------------------------------------------------------
-- Respuestas de los comprobantes (facturacion.seguimiento tipo 'CP') por fecha de respuesta
-----------------------------------------------------------------------------------------------

-- ADRespuesta.Listar: las respuestas de la empresa recibidas el dia de @FechaPeticion. Todas las
-- columnas se leen con ToString; IdDocumentoCliente y Respuesta luego con CInt.
CREATE OR REPLACE FUNCTION facturacion.usp_respuestas_lst(
    idempresa integer DEFAULT NULL,
    codigo varchar DEFAULT NULL,
    fechapeticion timestamp DEFAULT NULL)
RETURNS TABLE ("Tipo" varchar, "Serie" varchar, "Numero" varchar, "IdDocumentoCliente" integer,
               "IdSeguimiento" bigint, "Respuesta" integer, "DescripcionRespuesta" varchar,
               "FechaRespuesta" timestamp)
LANGUAGE sql STABLE AS $$
    SELECT c.tipocomprobante, c.serie, c.numero, coalesce(c.idcomprobantecliente, 0),
           s.idseguimiento, s.respuesta, coalesce(s.descripcionrespuesta, ''), s.fecharespuesta
    FROM facturacion.seguimiento s
    JOIN facturacion.comprobante c ON c.idcomprobante = s.idcomprobante
    WHERE s.idempresa = usp_respuestas_lst.idempresa
      AND s.tipo = 'CP'
      AND s.respuesta IS NOT NULL
      AND s.fecharespuesta::date = usp_respuestas_lst.fechapeticion::date
    ORDER BY s.fecharespuesta, s.idseguimiento;
$$;

-- ADRespuesta.ListaErrores: los errores (motivos) de la respuesta de un seguimiento.
CREATE OR REPLACE FUNCTION facturacion.usp_seguimientoerrores_lst(
    idseguimiento integer DEFAULT NULL)
RETURNS TABLE ("Descripcion" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.descripcionerror
    FROM facturacion.seguimientoerror e
    WHERE e.idseguimiento = usp_seguimientoerrores_lst.idseguimiento
    ORDER BY e.idseguimientoerror;
$$;

-----------------------------------------------------------------------------------------------
-- Respuestas de los resumenes diarios (seguimiento tipo 'RC' de facturacion.consolidado, tablas
-- de 22_resumen_baja.sql: por eso plpgsql, que no las busca al crear la funcion)
-----------------------------------------------------------------------------------------------

-- ADRespuesta.ListaRespuestasResumen: las respuestas de los resumenes de la empresa recibidas el
-- dia de @FechaPeticion; cada fila tambien da su IdSeguimiento para ListaMotivosResumen.
-- Nombre: el del archivo sin ".xml", el que toma ConfirmarRespuestaResumen (fn_consulta_nombreresumen
-- de 23_consultas.sql).
CREATE OR REPLACE FUNCTION facturacion.usp_respuestasresumen_lst(
    idempresa integer DEFAULT NULL,
    codigo varchar DEFAULT NULL,
    fechapeticion timestamp DEFAULT NULL)
RETURNS TABLE ("Nombre" varchar, "FechaEmision" timestamp, "FechaRespuesta" timestamp,
               "IdComprobanteCliente" varchar, "TipoResumen" varchar, "IdSeguimiento" bigint,
               "Respuesta" integer, "DescripcionRespuesta" varchar)
LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN QUERY
    SELECT facturacion.fn_consulta_nombreresumen(s.nombrearchivoxml), k.fechaemision, s.fecharespuesta, coalesce(k.idconsolidadocliente, '0'),
           s.tipo, s.idseguimiento, s.respuesta, coalesce(s.descripcionrespuesta, '')
    FROM facturacion.seguimiento s
    JOIN facturacion.consolidado k ON k.idconsolidado = s.idconsolidado
    WHERE s.idempresa = usp_respuestasresumen_lst.idempresa
      AND s.tipo = 'RC'
      AND s.respuesta IS NOT NULL
      AND s.fecharespuesta::date = usp_respuestasresumen_lst.fechapeticion::date
    ORDER BY s.fecharespuesta, s.idseguimiento;
END;
$$;

-- ADRespuesta.ListaMotivosResumen: los motivos de la respuesta de un resumen.
CREATE OR REPLACE FUNCTION facturacion.usp_seguimientoresumencontrol_lst(
    idseguimiento integer DEFAULT NULL)
RETURNS TABLE ("Descripcion" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.descripcionerror
    FROM facturacion.seguimientoerror e
    WHERE e.idseguimiento = usp_seguimientoresumencontrol_lst.idseguimiento
    ORDER BY e.idseguimientoerror;
$$;

-----------------------------------------------------------------------------------------------
-- Comprobantes recibidos de proveedores
-----------------------------------------------------------------------------------------------

-- Comprobantes que los proveedores emitieron a la empresa (los registran los procedimientos
-- FacturacionProveedor.usp_Comprobante_regCab / usp_ComprobanteRegDocumentos, que ningun trabajo
-- llama). nrodocumento: RUC del proveedor; fechaobtencion: cuando se recibio.
CREATE TABLE facturacionproveedor.comprobante (
    idcomprobante       serial PRIMARY KEY,
    idempresa           integer      NOT NULL REFERENCES maestro.empresa (idempresa),
    tipodocumento       varchar(1)   NOT NULL DEFAULT '6',
    nrodocumento        varchar(15)  NOT NULL,
    razonsocial         varchar(500) NOT NULL DEFAULT '',
    tipocomprobante     varchar(2)   NOT NULL,
    serie               varchar(6)   NOT NULL,
    numero              varchar(20)  NOT NULL,
    fechaemision        timestamp,
    fechaobtencion      timestamp    NOT NULL DEFAULT now(),
    UNIQUE (idempresa, nrodocumento, tipocomprobante, serie, numero)
);

-- LNComprobante.ListarComprobantesProveedor: los comprobantes recibidos por la empresa de @ruc el
-- dia de @FechaConsulta (Ruc = el del proveedor).
CREATE OR REPLACE FUNCTION facturacionproveedor.usp_consultarcomprobantesproveedor(
    ruc varchar DEFAULT NULL,
    codigo varchar DEFAULT NULL,
    fechaconsulta timestamp DEFAULT NULL)
RETURNS TABLE ("Ruc" varchar, "TipoComprobante" varchar, "Serie" varchar, "Numero" varchar)
LANGUAGE sql STABLE AS $$
    SELECT p.nrodocumento, p.tipocomprobante, p.serie, p.numero
    FROM facturacionproveedor.comprobante p
    JOIN maestro.empresa e ON e.idempresa = p.idempresa
    WHERE e.ruc = rtrim(usp_consultarcomprobantesproveedor.ruc)
      AND p.fechaobtencion::date = usp_consultarcomprobantesproveedor.fechaconsulta::date
    ORDER BY p.fechaobtencion, p.idcomprobante;
$$;

-----------------------------------------------------------------------------------------------
-- Estados del comprobante ante el cliente: otorgado (facturacion.comprobante.fechaotorgamiento),
-- leido y rechazado (facturacion.comprobanteestado)
-----------------------------------------------------------------------------------------------

CREATE TABLE facturacion.comprobanteestado (
    idcomprobante       integer PRIMARY KEY REFERENCES facturacion.comprobante (idcomprobante),
    leido               boolean      NOT NULL DEFAULT false,
    fechaleido          timestamp,
    rechazo             boolean      NOT NULL DEFAULT false,
    fecharechazo        timestamp,
    textomotivo         varchar(500) NOT NULL DEFAULT ''
);

-- LNComprobante.OtorgarComprobante: una fila; Estado '1' rechaza el otorgamiento con el Motivo,
-- otro Estado lo registra. @Serie llega cortada a 4 y @Numero a 8.
CREATE OR REPLACE FUNCTION facturacion.usp_comprobanteotorgar_ins(
    idempresa integer DEFAULT NULL,
    serie varchar DEFAULT NULL,
    numero varchar DEFAULT NULL,
    tipocomprobante varchar DEFAULT NULL,
    fechaotorgamiento timestamp DEFAULT NULL)
RETURNS TABLE ("Estado" varchar, "Motivo" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vid integer;
    vfecha timestamp;
BEGIN
    SELECT c.idcomprobante, c.fechaotorgamiento INTO vid, vfecha
    FROM facturacion.comprobante c
    WHERE c.idempresa = usp_comprobanteotorgar_ins.idempresa
      AND c.tipocomprobante = upper(rtrim(usp_comprobanteotorgar_ins.tipocomprobante))
      AND c.serie = upper(rtrim(usp_comprobanteotorgar_ins.serie))
      AND ltrim(c.numero, '0') = ltrim(rtrim(usp_comprobanteotorgar_ins.numero), '0');

    IF vid IS NULL THEN
        RETURN QUERY SELECT '1'::varchar, 'El comprobante no se encuentra registrado.'::varchar;
    ELSIF vfecha IS NOT NULL THEN
        RETURN QUERY SELECT '1'::varchar, 'El comprobante ya se encuentra otorgado.'::varchar;
    ELSE
        UPDATE facturacion.comprobante SET fechaotorgamiento = usp_comprobanteotorgar_ins.fechaotorgamiento
        WHERE idcomprobante = vid;
        RETURN QUERY SELECT '0'::varchar, 'Comprobante otorgado.'::varchar;
    END IF;
END;
$$;

-- AdConsultaEstadoComprobante.ListarEstadoComprobante: los comprobantes de la empresa, los mas
-- recientes primero, hasta @CantidadComprobante (0 o menos: todos), con sus estados; Otorgar,
-- Leido y Rechazo 1 = activo (el codigo lee sus fechas entonces), 0 = no.
CREATE OR REPLACE FUNCTION facturacion.usp_seguimientoestadoconsulta_lst(
    idempresa integer DEFAULT NULL,
    cantidadcomprobante integer DEFAULT 0)
RETURNS TABLE ("IdComprobante" integer, "TipoComprobante" varchar, "Serie" varchar, "Numero" varchar,
               "IdComprobanteCliente" integer, "Otorgar" integer, "FechaOtorgado" timestamp,
               "Leido" integer, "FechaLeido" timestamp, "Rechazo" integer, "FechaRechazo" timestamp,
               "TextoMotivo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.idcomprobante, c.tipocomprobante, c.serie, c.numero, coalesce(c.idcomprobantecliente, 0),
           (c.fechaotorgamiento IS NOT NULL)::integer, c.fechaotorgamiento,
           coalesce(x.leido, false)::integer, x.fechaleido,
           coalesce(x.rechazo, false)::integer, x.fecharechazo, coalesce(x.textomotivo, '')
    FROM facturacion.comprobante c
    LEFT JOIN facturacion.comprobanteestado x ON x.idcomprobante = c.idcomprobante
    WHERE c.idempresa = usp_seguimientoestadoconsulta_lst.idempresa
    ORDER BY c.idcomprobante DESC
    LIMIT CASE WHEN usp_seguimientoestadoconsulta_lst.cantidadcomprobante > 0
               THEN usp_seguimientoestadoconsulta_lst.cantidadcomprobante END;
$$;

-- Columnas del DataTable de LnConsultaEstadoComprobante.ListarConfirmacionComprobante, en su orden.
CREATE SCHEMA IF NOT EXISTS tvp;
CREATE TYPE tvp.seguimientoconfirmarestadoconsulta AS (
    "IdCliente" text, "TipoComprobante" text, "Serie" text, "Numero" text,
    "Otorgado" text, "Leido" text, "Rechazo" text);

-- AdConsultaEstadoComprobante.EstadoComprobanteActualizar: cada fila ubica un comprobante de la
-- empresa por tipo, serie y numero (o, si falta alguno, por IdCliente = IdComprobanteCliente) y
-- registra los estados marcados "2" (un "1" no cambia nada). Rows(0)(0): comprobantes procesados.
CREATE OR REPLACE FUNCTION facturacion.usp_seguimientoestadoconsulta_upd(
    seguimientoconfirmarestadoconsulta json DEFAULT '[]',
    idempresa integer DEFAULT NULL)
RETURNS TABLE ("Procesados" integer)
LANGUAGE plpgsql AS $$
DECLARE
    r tvp.seguimientoconfirmarestadoconsulta;
    vid integer;
    vprocesados integer := 0;
BEGIN
    FOR r IN SELECT * FROM json_populate_recordset(null::tvp.seguimientoconfirmarestadoconsulta,
                                                   usp_seguimientoestadoconsulta_upd.seguimientoconfirmarestadoconsulta)
    LOOP
        vid := NULL;
        IF coalesce(r."TipoComprobante", '') <> '' AND coalesce(r."Serie", '') <> '' AND coalesce(r."Numero", '') <> '' THEN
            SELECT c.idcomprobante INTO vid FROM facturacion.comprobante c
            WHERE c.idempresa = usp_seguimientoestadoconsulta_upd.idempresa
              AND c.tipocomprobante = upper(rtrim(r."TipoComprobante"))
              AND c.serie = upper(rtrim(r."Serie"))
              AND ltrim(c.numero, '0') = ltrim(rtrim(r."Numero"), '0');
        ELSE
            SELECT c.idcomprobante INTO vid FROM facturacion.comprobante c
            WHERE c.idempresa = usp_seguimientoestadoconsulta_upd.idempresa
              AND c.idcomprobantecliente::text = rtrim(r."IdCliente")
            ORDER BY c.idcomprobante DESC LIMIT 1;
        END IF;
        CONTINUE WHEN vid IS NULL;

        IF r."Otorgado" = '2' THEN
            UPDATE facturacion.comprobante SET fechaotorgamiento = coalesce(fechaotorgamiento, now())
            WHERE idcomprobante = vid;
        END IF;
        INSERT INTO facturacion.comprobanteestado (idcomprobante) VALUES (vid) ON CONFLICT DO NOTHING;
        IF r."Leido" = '2' THEN
            UPDATE facturacion.comprobanteestado SET leido = true, fechaleido = coalesce(fechaleido, now())
            WHERE idcomprobante = vid;
        END IF;
        IF r."Rechazo" = '2' THEN
            UPDATE facturacion.comprobanteestado SET rechazo = true, fecharechazo = coalesce(fecharechazo, now())
            WHERE idcomprobante = vid;
        END IF;
        vprocesados := vprocesados + 1;
    END LOOP;
    RETURN QUERY SELECT vprocesados;
END;
$$;
