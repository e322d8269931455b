-- Procedimientos del registro de comprobantes (WSComprobante.Registrar -> LPMetodos.Registrar):
-- estado previo, cliente, cabecera y detalles en una transaccion (LNComprobante.Registro_Total)
-- y el nombre del certificado de la firma nativa. Misma convencion que 10_comun.sql.
-- Las tablas que llegan como parametros estructurados (SqlDbType.Structured) entran como json:
-- un arreglo de objetos con las columnas del DataTable que arma LPMetodos.Registrar.

-----------------------------------------------------------------------------------------------
-- Validaciones y consultas previas
-----------------------------------------------------------------------------------------------

-- LNComprobante.ValidarEstadoComprobante: siempre una fila; Resultado > 0 rechaza el comprobante
-- con el Mensaje (ya registrado para la empresa). @Serie llega cortada a 4 y @Numero a 8; los
-- numeros se comparan sin ceros a la izquierda, como en las consultas (23_consultas.sql).
CREATE OR REPLACE FUNCTION facturacion.usp_comprobantevalidarestado_lst(
    serie varchar DEFAULT '',
    numero varchar DEFAULT '',
    tipocomprobante varchar DEFAULT '',
    idempresa integer DEFAULT 0)
RETURNS TABLE ("Resultado" integer, "Mensaje" varchar)
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN c.idcomprobante IS NULL THEN 0 ELSE 1 END,
           CASE WHEN c.idcomprobante IS NULL THEN ''::varchar
                ELSE ('El comprobante ' || c.tipocomprobante || '-' || c.serie || '-' || c.numero
                      || ' ya se encuentra registrado.')::varchar END
    FROM (SELECT 1) x
    LEFT JOIN facturacion.comprobante c
           ON c.idempresa = usp_comprobantevalidarestado_lst.idempresa
          AND c.tipocomprobante = upper(rtrim(usp_comprobantevalidarestado_lst.tipocomprobante))
          AND upper(c.serie) = upper(rtrim(usp_comprobantevalidarestado_lst.serie))
          AND ltrim(c.numero, '0') = ltrim(rtrim(usp_comprobantevalidarestado_lst.numero), '0');
$$;

-- LNCliente.Listar: el cliente (receptor) de la empresa por su numero de documento; sin fila el
-- codigo usa 0 y 0 (usp_Comprobante_regCab lo registra).
CREATE OR REPLACE FUNCTION facturacion.usp_cliente_lstweb(
    ruc varchar DEFAULT '',
    idempresa integer DEFAULT 0)
RETURNS TABLE ("IdCliente" integer, "Contacto" integer)
LANGUAGE sql STABLE AS $$
    SELECT c.idcliente, c.contacto
    FROM facturacion.cliente c
    WHERE c.idempresa = usp_cliente_lstweb.idempresa AND c.ruc = rtrim(usp_cliente_lstweb.ruc);
$$;

-- ConfigLog.UtilizaFirmaNativa (ExecuteScalar): FriendlyName del certificado de la empresa;
-- '' firma con el almacen JKS.
CREATE OR REPLACE FUNCTION maestro.obtenernombrecertificado(
    ruc varchar DEFAULT '')
RETURNS TABLE ("NombreCertificado" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.nombrecertificado FROM maestro.empresa e WHERE e.ruc = rtrim(obtenernombrecertificado.ruc);
$$;

-- Plantillas de los correos a terceros (ENCorreoTerceros.Template; LPMetodos.ListadoTercero pone EST
-- a la que llega vacia)
CREATE TABLE correo.tipoplantilla (
    codigo          varchar(3) PRIMARY KEY
);
INSERT INTO correo.tipoplantilla (codigo) VALUES ('EST'), ('TRI');

-- LNComprobante.ValidarExistenciaTipoPlantilla: el catalogo de plantillas
CREATE OR REPLACE FUNCTION correo.usplistatipoplantilla()
RETURNS TABLE ("codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT p.codigo FROM correo.tipoplantilla p ORDER BY p.codigo;
$$;

-- LPMetodos.ValidarCorreo (ADEmpresa.ValidarCorreo): el formato de correo de la empresa
CREATE OR REPLACE FUNCTION facturacion.uspvalidacioncorreo(
    idempresa integer DEFAULT NULL)
RETURNS TABLE ("FormatoCorreo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.formatocorreo FROM maestro.empresa e WHERE e.idempresa = uspvalidacioncorreo.idempresa;
$$;

-----------------------------------------------------------------------------------------------
-- Registro (LNComprobante.Registro_Total, una transaccion del cliente)
-----------------------------------------------------------------------------------------------

-- Filas de una tabla estructurada en facturacion.comprobantedato (tabla = nombre del parametro).
CREATE OR REPLACE FUNCTION facturacion.fn_comprobantedato_ins(pidcomprobante integer, ptabla varchar, pdatos json)
RETURNS integer
LANGUAGE plpgsql AS $$
DECLARE
    vfilas integer;
BEGIN
    IF pdatos IS NULL OR json_typeof(pdatos) <> 'array' THEN
        RETURN 0;
    END IF;
    INSERT INTO facturacion.comprobantedato (idcomprobante, tabla, fila, datos)
    SELECT pidcomprobante, ptabla, f.fila, f.datos::jsonb
    FROM json_array_elements(pdatos) WITH ORDINALITY AS f (datos, fila);
    GET DIAGNOSTICS vfilas = ROW_COUNT;
    RETURN vfilas;
END;
$$;

-- ADComprobante.RegistrarCabecera: IdComprobante > 0 es el id nuevo; 0 rechaza con Mensaje (el
-- mismo tipo, serie y numero, sin ceros a la izquierda, ya registrado para la empresa).
-- Guarda la cabecera, el cliente (si aun no existe), los bytes del XML firmado y su fila de
-- seguimiento (tipo 'CP', sin enviar).
CREATE OR REPLACE FUNCTION facturacion.usp_comprobante_regcab(
    ruc varchar DEFAULT '',
    razonsocial varchar DEFAULT '',
    serie varchar DEFAULT '',
    numero varchar DEFAULT '',
    fechaemision timestamp DEFAULT NULL,
    descuentoglobal numeric DEFAULT 0,
    glosa varchar DEFAULT '',
    totalcargo numeric DEFAULT 0,
    importetotal numeric DEFAULT 0,
    moneda varchar DEFAULT '',
    tipocomprobante varchar DEFAULT '',
    tipodocumentoidentidad varchar DEFAULT '',
    idempresa integer DEFAULT 0,
    direccioncliente varchar DEFAULT '',
    conceptodetraccion varchar DEFAULT '',
    otorgar varchar DEFAULT '0',
    codigodebarras text DEFAULT NULL,
    valorhash text DEFAULT NULL,
    correoelectronico varchar DEFAULT '',
    idcomprobantecliente integer DEFAULT 0,
    idcliente integer DEFAULT 0,
    contcontactos integer DEFAULT 0,
    nombrearchivoxml varchar DEFAULT NULL,
    archivoxml bytea DEFAULT NULL,
    totalimpuesto numeric DEFAULT 0,
    totalneto numeric DEFAULT 0,
    alias varchar DEFAULT NULL,
    fldocref integer DEFAULT 0,
    tipointegracion varchar DEFAULT 'WS',
    nombrearchivoplano varchar DEFAULT '',
    correojson text DEFAULT '',
    plantillacorreo varchar DEFAULT '',
    correoemisormascara varchar DEFAULT '',
    sucursal varchar DEFAULT '',
    sistemaemision varchar DEFAULT '',
    prepago integer DEFAULT 0,
    tipoplantilla varchar DEFAULT NULL,
    codigoautenticacioncorreo varchar DEFAULT NULL)
RETURNS TABLE ("IdComprobante" integer, "Mensaje" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vtipo varchar := upper(rtrim(coalesce(usp_comprobante_regcab.tipocomprobante, '')));
    vserie varchar := upper(rtrim(coalesce(usp_comprobante_regcab.serie, '')));
    vnumero varchar := rtrim(coalesce(usp_comprobante_regcab.numero, ''));
    vidcliente integer := coalesce(usp_comprobante_regcab.idcliente, 0);
    vid integer;
BEGIN
    IF EXISTS (SELECT 1 FROM facturacion.comprobante c
               WHERE c.idempresa = usp_comprobante_regcab.idempresa AND c.tipocomprobante = vtipo
                 AND c.serie = vserie AND ltrim(c.numero, '0') = ltrim(vnumero, '0')) THEN
        RETURN QUERY SELECT 0, ('El comprobante ' || vtipo || '-' || vserie || '-' || vnumero
                                || ' ya se encuentra registrado.')::varchar;
        RETURN;
    END IF;

    IF vidcliente = 0 THEN
        INSERT INTO facturacion.cliente AS k (idempresa, ruc, tipodocumentoidentidad, razonsocial, direccion, correoelectronico)
        VALUES (usp_comprobante_regcab.idempresa, rtrim(coalesce(usp_comprobante_regcab.ruc, '')),
                left(coalesce(usp_comprobante_regcab.tipodocumentoidentidad, ''), 1),
                coalesce(usp_comprobante_regcab.razonsocial, ''), coalesce(usp_comprobante_regcab.direccioncliente, ''),
                coalesce(usp_comprobante_regcab.correoelectronico, ''))
        ON CONFLICT ON CONSTRAINT cliente_idempresa_ruc_key DO UPDATE SET razonsocial = EXCLUDED.razonsocial
        RETURNING k.idcliente INTO vidcliente;
    END IF;

    INSERT INTO facturacion.comprobante (
        idempresa, tipocomprobante, serie, numero, fechaemision, ruc, razonsocial, tipodocumentoidentidad,
        direccioncliente, moneda, descuentoglobal, totalcargo, importetotal, totalimpuesto, totalneto, glosa,
        conceptodetraccion, otorgar, codigodebarras, valorhash, correoelectronico, idcomprobantecliente,
        idcliente, contcontactos, nombrearchivoxml, alias, fldocref, tipointegracion, nombrearchivoplano,
        correojson, plantillacorreo, correoemisormascara, sucursal, sistemaemision, prepago, tipoplantilla,
        codigoautenticacioncorreo)
    VALUES (
        usp_comprobante_regcab.idempresa, vtipo, vserie, vnumero, usp_comprobante_regcab.fechaemision,
        rtrim(usp_comprobante_regcab.ruc), usp_comprobante_regcab.razonsocial, usp_comprobante_regcab.tipodocumentoidentidad,
        usp_comprobante_regcab.direccioncliente, usp_comprobante_regcab.moneda,
        coalesce(usp_comprobante_regcab.descuentoglobal, 0), coalesce(usp_comprobante_regcab.totalcargo, 0),
        coalesce(usp_comprobante_regcab.importetotal, 0), coalesce(usp_comprobante_regcab.totalimpuesto, 0),
        coalesce(usp_comprobante_regcab.totalneto, 0), usp_comprobante_regcab.glosa,
        usp_comprobante_regcab.conceptodetraccion, usp_comprobante_regcab.otorgar, usp_comprobante_regcab.codigodebarras,
        usp_comprobante_regcab.valorhash, usp_comprobante_regcab.correoelectronico, usp_comprobante_regcab.idcomprobantecliente,
        vidcliente, coalesce(usp_comprobante_regcab.contcontactos, 0), usp_comprobante_regcab.nombrearchivoxml,
        usp_comprobante_regcab.alias, coalesce(usp_comprobante_regcab.fldocref, 0),
        coalesce(usp_comprobante_regcab.tipointegracion, 'WS'), usp_comprobante_regcab.nombrearchivoplano,
        usp_comprobante_regcab.correojson, usp_comprobante_regcab.plantillacorreo, usp_comprobante_regcab.correoemisormascara,
        usp_comprobante_regcab.sucursal, usp_comprobante_regcab.sistemaemision, coalesce(usp_comprobante_regcab.prepago, 0),
        usp_comprobante_regcab.tipoplantilla, usp_comprobante_regcab.codigoautenticacioncorreo)
    RETURNING facturacion.comprobante.idcomprobante INTO vid;

    INSERT INTO facturacion.comprobantexml (idcomprobante, nombrearchivoxml, archivoxml)
    VALUES (vid, usp_comprobante_regcab.nombrearchivoxml, usp_comprobante_regcab.archivoxml);

    INSERT INTO facturacion.seguimiento (idempresa, idcomprobante, tipo, tipocomprobante, serie, numero,
                                         nombrearchivoxml, archivoxml)
    VALUES (usp_comprobante_regcab.idempresa, vid, 'CP', vtipo, vserie, vnumero,
            usp_comprobante_regcab.nombrearchivoxml, usp_comprobante_regcab.archivoxml);

    RETURN QUERY SELECT vid, 'Comprobante registrado.'::varchar;
END;
$$;

-- ADComprobante.RegistrarDetalles_A: IdComprobante 1 deja seguir; CantidadDetalle son las
-- lineas guardadas (Item de cada una).
CREATE SCHEMA IF NOT EXISTS tvp;
-- Columnas de @ComprobanteDetalle en el orden en que Registrar arma la tabla.
CREATE TYPE tvp.comprobantedetalle AS ("Item" text, "Codigo" text, "Descripcion" text, "UnidadComercial" text,
    "Cantidad" text, "ValorVentaUnitario" text, "ValorVentaUnitarioIncIgv" text, "CodigoTipoPrecio" text,
    "Total" text, "Determinante" text);
CREATE OR REPLACE FUNCTION facturacion.usp_comprobante_regdet_a(
    idcomprobante integer DEFAULT 0,
    comercioexterior json DEFAULT NULL,
    comercioexteriordetalle json DEFAULT NULL,
    comprobantedetalle json DEFAULT NULL,
    comprobantedetalleimpuesto json DEFAULT NULL,
    comprobantedescuentocargodetalle json DEFAULT NULL,
    flagcantidadactivo integer DEFAULT 0,
    tablapercepcion json DEFAULT NULL)
RETURNS TABLE ("IdComprobante" integer, "Mensaje" varchar, "CantidadDetalle" integer)
LANGUAGE plpgsql AS $$
DECLARE
    vid integer := usp_comprobante_regdet_a.idcomprobante;
    vlineas integer := 0;
BEGIN
    IF usp_comprobante_regdet_a.comprobantedetalle IS NOT NULL
       AND json_typeof(usp_comprobante_regdet_a.comprobantedetalle) = 'array' THEN
        INSERT INTO facturacion.comprobantedetalle (idcomprobante, item, datos)
        SELECT vid,
               CASE WHEN (d.datos ->> 'Item') ~ '^\s*[0-9]{1,9}\s*$' THEN trim(d.datos ->> 'Item')::integer END,
               d.datos::jsonb
        FROM json_array_elements(usp_comprobante_regdet_a.comprobantedetalle) AS d (datos);
        GET DIAGNOSTICS vlineas = ROW_COUNT;
    END IF;

    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComercioExterior', usp_comprobante_regdet_a.comercioexterior);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComercioExteriorDetalle', usp_comprobante_regdet_a.comercioexteriordetalle);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteDetalleImpuesto', usp_comprobante_regdet_a.comprobantedetalleimpuesto);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteDescuentoCargoDetalle', usp_comprobante_regdet_a.comprobantedescuentocargodetalle);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'TablaPercepcion', usp_comprobante_regdet_a.tablapercepcion);

    UPDATE facturacion.comprobante c SET cantidaddetalle = vlineas WHERE c.idcomprobante = vid;

    RETURN QUERY SELECT 1, 'Detalle registrado.'::varchar, vlineas;
END;
$$;

-- ADComprobante.RegistrarDetalles_B: IdComprobante 1 deja seguir.
CREATE OR REPLACE FUNCTION facturacion.usp_comprobante_regdet_b(
    idcomprobante integer DEFAULT 0,
    comprobanteguia json DEFAULT NULL,
    comprobanteotrosdocumentos json DEFAULT NULL,
    comprobanteimpuestos json DEFAULT NULL,
    comprobantemotivodocumento json DEFAULT NULL,
    comprobantedescuentocargocabecera json DEFAULT NULL,
    comprobantemotivodocumentosustento json DEFAULT NULL,
    comprobantenotacreditodocref json DEFAULT NULL,
    comprobantepropiedadesadicionales json DEFAULT NULL,
    comprobantepropiedadesadicionalesinvoice json DEFAULT NULL,
    comprobantemontosadicionales json DEFAULT NULL,
    comprobantedetraccion json DEFAULT NULL,
    comprobantehospedaje json DEFAULT NULL,
    comprobantedatocontacto json DEFAULT NULL,
    comprobantetipocambio json DEFAULT NULL,
    comprobanteterminoformapago json DEFAULT NULL,
    vehiculo json DEFAULT NULL,
    vendedor json DEFAULT NULL)
RETURNS TABLE ("IdComprobante" integer, "Mensaje" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vid integer := usp_comprobante_regdet_b.idcomprobante;
BEGIN
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteGuia', usp_comprobante_regdet_b.comprobanteguia);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteOtrosDocumentos', usp_comprobante_regdet_b.comprobanteotrosdocumentos);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteImpuestos', usp_comprobante_regdet_b.comprobanteimpuestos);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteMotivoDocumento', usp_comprobante_regdet_b.comprobantemotivodocumento);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteDescuentoCargoCabecera', usp_comprobante_regdet_b.comprobantedescuentocargocabecera);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteMotivoDocumentoSustento', usp_comprobante_regdet_b.comprobantemotivodocumentosustento);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteNotaCreditoDocRef', usp_comprobante_regdet_b.comprobantenotacreditodocref);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobantePropiedadesAdicionales', usp_comprobante_regdet_b.comprobantepropiedadesadicionales);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobantePropiedadesAdicionalesInvoice', usp_comprobante_regdet_b.comprobantepropiedadesadicionalesinvoice);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteMontosAdicionales', usp_comprobante_regdet_b.comprobantemontosadicionales);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteDetraccion', usp_comprobante_regdet_b.comprobantedetraccion);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteHospedaje', usp_comprobante_regdet_b.comprobantehospedaje);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteDatoContacto', usp_comprobante_regdet_b.comprobantedatocontacto);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteTipoCambio', usp_comprobante_regdet_b.comprobantetipocambio);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteTerminoFormaPago', usp_comprobante_regdet_b.comprobanteterminoformapago);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'vehiculo', usp_comprobante_regdet_b.vehiculo);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'vendedor', usp_comprobante_regdet_b.vendedor);

    RETURN QUERY SELECT 1, 'Detalle registrado.'::varchar;
END;
$$;

-- ADComprobante.RegistrarDetalles_C: solo 0 es un fallo.
CREATE OR REPLACE FUNCTION facturacion.usp_comprobante_regdet_c(
    idcomprobante integer DEFAULT 0,
    comprobantecabeceraadicional json DEFAULT NULL,
    comprobanteprepago json DEFAULT NULL)
RETURNS TABLE ("IdComprobante" integer, "Mensaje" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vid integer := usp_comprobante_regdet_c.idcomprobante;
BEGIN
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobanteCabeceraAdicional', usp_comprobante_regdet_c.comprobantecabeceraadicional);
    PERFORM facturacion.fn_comprobantedato_ins(vid, 'ComprobantePrepago', usp_comprobante_regdet_c.comprobanteprepago);

    RETURN QUERY SELECT vid, 'Comprobante registrado correctamente.'::varchar;
END;
$$;
