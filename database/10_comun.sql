-- Procedimientos por los que pasan todos los trabajos: configuracion, empresa, maestros activos,
-- mapeos, traduccion de codigos y bloqueo temporal del comprobante.
-- Convencion: [Esquema].[usp_Nombre] de SQL Server = funcion esquema.usp_nombre; cada parametro
-- @Nombre = parametro nombre (minusculas) con DEFAULT; un resultado = RETURNS TABLE, varios =
-- parametros OUT refcursor en orden; otro OUT/INOUT = valor de salida; OUT rows_affected = filas
-- afectadas de ExecuteNonQuery. Las columnas devueltas llevan el nombre con que las lee el codigo.
-- Comparaciones de texto sin distinguir mayusculas ni espacios finales, como SQL Server.

-----------------------------------------------------------------------------------------------
-- Configuracion
-----------------------------------------------------------------------------------------------

-- ADSeguridad.ListarConfiguracion, ConfigLog, MyConfiguratorAttribute: filas del servicio pedido y
-- de 'ALL', las de la empresa antes que las generales (el codigo toma la primera de cada codigo).
CREATE OR REPLACE FUNCTION seguridad.usp_configuracion_lst(
    servicio varchar DEFAULT 'ALL',
    idempresa integer DEFAULT 0)
RETURNS TABLE ("CodigoConfiguracion" varchar, "Valor" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigoconfiguracion, c.valor
    FROM seguridad.configuracion c
    WHERE (upper(c.servicio) = 'ALL' OR upper(c.servicio) = upper(rtrim(usp_configuracion_lst.servicio)))
      AND (c.idempresa = 0 OR c.idempresa = coalesce(usp_configuracion_lst.idempresa, 0))
    ORDER BY (c.idempresa <> 0) DESC, (upper(c.servicio) <> 'ALL') DESC, c.idconfiguracion;
$$;

-- LNComprobante.RutaMapeoSoap (FnMapeoSoap): Rows(0)("valor") del codigo pedido.
CREATE OR REPLACE FUNCTION seguridad.uspmostrarconfiguracion(
    codigo varchar DEFAULT NULL)
RETURNS TABLE ("CodigoConfiguracion" varchar, "valor" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigoconfiguracion, c.valor
    FROM seguridad.configuracion c
    WHERE upper(c.codigoconfiguracion) = upper(rtrim(uspmostrarconfiguracion.codigo))
    ORDER BY (c.idempresa <> 0), (upper(c.servicio) <> 'ALL'), c.idconfiguracion;
$$;

-----------------------------------------------------------------------------------------------
-- Empresa: maestros activos, mapeos
-----------------------------------------------------------------------------------------------

-- LNMaestroActivo.MaestrosActivados: primer resultado (Tables(0)) los indicadores de la empresa;
-- segundo (Tables(1)) su Estado: 0 el RUC no existe, 1 activa, 2 deshabilitada.
CREATE OR REPLACE FUNCTION facturacion.usp_comprobante_lst_maestrosactivos_xempresa(
    ruc varchar DEFAULT NULL,
    OUT maestros refcursor,
    OUT estado refcursor)
LANGUAGE plpgsql AS $$
DECLARE
    vidempresa integer;
    videstado integer;
BEGIN
    SELECT e.idempresa, e.idestado INTO vidempresa, videstado
    FROM maestro.empresa e
    WHERE e.ruc = rtrim(usp_comprobante_lst_maestrosactivos_xempresa.ruc);

    OPEN maestros FOR
        SELECT m.idempresa                AS "IdEmpresa",
               m.tipodocumento            AS "TipoDocumento",
               m.moneda                   AS "Moneda",
               m.unidadmedida             AS "UnidadMedida",
               m.pais                     AS "Pais",
               m.motivodescuentocargo     AS "MotivoDescuentoCargo",
               m.tipotributo              AS "TipoTributo",
               m.tipodocumentoidentidad   AS "TipoDocumentoIdentidad",
               m.tipoafectacionigv        AS "TipoAfectacionIgv",
               m.tiposistemaisc           AS "TipoSistemaISC",
               m.motivoemisionnotacredito AS "MotivoEmisionNotaCredito",
               m.motivoemisionnotadebito  AS "MotivoEmisionNotaDebito",
               m.tipoimporteboletasventa  AS "TipoImporteBoletasVenta",
               m.tipodocumentoreferencia  AS "TipoDocumentoReferencia",
               m.categoriatributos        AS "CategoriaTributos",
               m.tipooperacion            AS "TipoOperacion"
        FROM maestro.maestrosactivos m
        WHERE m.idempresa = vidempresa;

    OPEN estado FOR
        SELECT CASE WHEN vidempresa IS NULL THEN 0
                    WHEN videstado = 1 THEN 1
                    ELSE 2 END AS "Estado";
END;
$$;

-- LNComprobante.ValidarRegistroMapeo: una columna por indicador (el codigo lee la del nombre
-- pedido). Sin fila (RUC desconocido) el codigo toma el mapeo como activo.
CREATE OR REPLACE FUNCTION maestro.uspverificacionmapeos(
    ruc varchar DEFAULT NULL)
RETURNS TABLE ("M_RegistrarSoapXml" boolean, "M_RegistrarSoapRC" boolean,
               "M_RegistrarSoapCB" boolean, "EvitarDuplicado" boolean)
LANGUAGE sql STABLE AS $$
    SELECT m.m_registrarsoapxml, m.m_registrarsoaprc, m.m_registrarsoapcb, m.evitarduplicado
    FROM maestro.mapeo m
    JOIN maestro.empresa e ON e.idempresa = m.idempresa
    WHERE e.ruc = rtrim(uspverificacionmapeos.ruc);
$$;

-- LNMaestroActivo.Formatos_Empresa: formato .NET de las fechas devueltas a la empresa.
CREATE OR REPLACE FUNCTION maestro.usp_formatosempresa_lst(
    idempresa integer DEFAULT NULL)
RETURNS TABLE ("FormatoFecha" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.formatofecha FROM maestro.empresa e WHERE e.idempresa = usp_formatosempresa_lst.idempresa;
$$;

-----------------------------------------------------------------------------------------------
-- Empresa: listados y mantenimiento (ADEmpresa)
-----------------------------------------------------------------------------------------------

-- ADEmpresa.Listar_xRuc: la fila de la empresa (cualquier estado); @ID OUTPUT devuelve su id.
CREATE OR REPLACE FUNCTION maestro.usp_empresa_lst_xruc(
    INOUT id integer DEFAULT NULL,
    ruc varchar DEFAULT NULL,
    OUT empresa refcursor)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT coalesce(max(e.idempresa), 0) INTO id
    FROM maestro.empresa e WHERE e.ruc = rtrim(usp_empresa_lst_xruc.ruc);

    OPEN empresa FOR
        SELECT e.idempresa              AS "IdEmpresa",
               e.idestado               AS "IdEstado",
               e.ruc                    AS "RUC",
               e.nombrecomercial        AS "NOMBRECOMERCIAL",
               e.razonsocial            AS "RAZONSOCIAL",
               e.codigotipodocumento    AS "CodigoTipoDocumento",
               e.coddepartamento        AS "CODIGODEPARTAMENTO",
               e.codprovincia           AS "CODIGOPROVINCIA",
               e.coddistrito            AS "CODIGODISTRITO",
               e.departamento           AS "DEPARTAMENTO",
               e.provincia              AS "PROVINCIA",
               e.distrito               AS "DISTRITO",
               e.urbanizacion           AS "URBANIZACION",
               e.calle                  AS "CALLE",
               p.codigo                 AS "Codigo",
               e.usuariocertificado     AS "UsuarioCertificado",
               e.contrasenacertificado  AS "ContrasenaCertificado",
               e.contrasenarepositorio  AS "ContrasenaRepositorio",
               e.nombrecertificado      AS "NombreCertificado",
               e.activarnuevord         AS "ActivarNuevoRD",
               e.cantidadenvioresumen   AS "CantidadEnvioResumen",
               e.habilitarcontingencia  AS "HabilitarContingencia",
               e.generarresumendiario   AS "GenerarResumenDiario",
               e.m_registrarresumen     AS "M_RegistrarResumen",
               e.m_registrarcomunicacionbaja AS "M_RegistrarComunicacionBaja",
               e.clave                  AS "Clave",
               e.formatofecha           AS "FormatoFecha",
               e.generacodigoqr         AS "GeneraCodigoQR"
        FROM maestro.empresa e
        JOIN maestrogeneral.pais p ON p.idpais = e.idpais
        WHERE e.ruc = rtrim(usp_empresa_lst_xruc.ruc);
END;
$$;

-- ADEmpresa.ListarEmpresa (ValidationDocument.GenerateMessage): emisor activo autorizado.
CREATE OR REPLACE FUNCTION maestro.usp_empresa_lst_ruc(
    ruc varchar DEFAULT NULL)
RETURNS TABLE ("IdEmpresa" integer, "Ruc" varchar, "RazonSocial" varchar, "NombreComercial" varchar,
               "UsuarioCertificado" varchar, "ContrasenaCertificado" varchar, "ContrasenaRepositorio" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.idempresa, e.ruc, e.razonsocial, e.nombrecomercial,
           e.usuariocertificado, e.contrasenacertificado, e.contrasenarepositorio
    FROM maestro.empresa e
    WHERE e.ruc = rtrim(usp_empresa_lst_ruc.ruc) AND e.idestado = 1;
$$;

-- LNEmpresa.ListarxId (RegistrarResumen)
CREATE OR REPLACE FUNCTION maestro.usp_empresa_lst_xid(
    idempresa integer DEFAULT NULL)
RETURNS TABLE ("IdEmpresa" integer, "Ruc" varchar, "RazonSocial" varchar, "NombreComercial" varchar,
               "CodigoTipoDocumento" varchar, "CasillaOrigen" varchar, "ContrasenaCasillaOrigen" varchar,
               "CasillaDestino" varchar, "UsuarioCertificado" varchar, "ContrasenaCertificado" varchar,
               "ContrasenaRepositorio" varchar)
LANGUAGE sql STABLE AS $$
    SELECT e.idempresa, e.ruc, e.razonsocial, e.nombrecomercial, e.codigotipodocumento,
           e.casillaorigen, e.contrasenacasillaorigen, e.casilladestino,
           e.usuariocertificado, e.contrasenacertificado, e.contrasenarepositorio
    FROM maestro.empresa e
    WHERE e.idempresa = usp_empresa_lst_xid.idempresa;
$$;

-- LNEmpresa.ExistenciaEmpresa: siempre una fila; IdEmpresa 0 cuando no hay empresa activa con
-- ese RUC, y RazonSocial lleva entonces el motivo (los llamadores lo muestran tras "Error: ").
CREATE OR REPLACE FUNCTION maestro.usp_empresaexistencia_lst(
    ruc varchar DEFAULT NULL)
RETURNS TABLE ("IdEmpresa" integer, "RazonSocial" varchar)
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN e.idestado = 1 THEN e.idempresa ELSE 0 END,
           CASE WHEN e.idempresa IS NULL
                    THEN ('El Ruc ' || coalesce(usp_empresaexistencia_lst.ruc, '') || ' de la Empresa no existe')::varchar
                WHEN e.idestado <> 1
                    THEN ('La empresa con el ruc ' || e.ruc || ' se encuentra deshabilitada')::varchar
                ELSE e.razonsocial END
    FROM (SELECT 1) x
    LEFT JOIN maestro.empresa e ON e.ruc = rtrim(usp_empresaexistencia_lst.ruc);
$$;

-- ADEmpresa.Listar: por estado (0 = todos), id (0 = todos) y texto en RUC o nombres.
CREATE OR REPLACE FUNCTION maestro.usp_empresa_lst(
    idestado integer DEFAULT 0,
    buscar varchar DEFAULT '',
    idempresa integer DEFAULT 0)
RETURNS TABLE ("IdEmpresa" integer, "IdEstado" integer, "Ruc" varchar, "NombreComercial" varchar,
               "RazonSocial" varchar, "CodDepartamento" varchar, "CodProvincia" varchar,
               "CodDistrito" varchar, "Urbanizacion" varchar, "Calle" varchar, "IdPais" integer)
LANGUAGE sql STABLE AS $$
    SELECT e.idempresa, e.idestado, e.ruc, e.nombrecomercial, e.razonsocial, e.coddepartamento,
           e.codprovincia, e.coddistrito, e.urbanizacion, e.calle, e.idpais
    FROM maestro.empresa e
    WHERE (coalesce(usp_empresa_lst.idestado, 0) = 0 OR e.idestado = usp_empresa_lst.idestado)
      AND (coalesce(usp_empresa_lst.idempresa, 0) = 0 OR e.idempresa = usp_empresa_lst.idempresa)
      AND (coalesce(rtrim(usp_empresa_lst.buscar), '') = ''
           OR e.ruc ILIKE '%' || rtrim(usp_empresa_lst.buscar) || '%'
           OR e.razonsocial ILIKE '%' || rtrim(usp_empresa_lst.buscar) || '%'
           OR e.nombrecomercial ILIKE '%' || rtrim(usp_empresa_lst.buscar) || '%')
    ORDER BY e.idempresa;
$$;

-- ADEmpresa.Registrar: ExecuteNonQuery devuelve las filas insertadas.
CREATE OR REPLACE FUNCTION maestro.usp_empresa_ins(
    idestado integer DEFAULT 1,
    idusuario integer DEFAULT 0,
    ruc varchar DEFAULT NULL,
    nombrecomercial varchar DEFAULT '',
    razonsocial varchar DEFAULT '',
    coddepartamento varchar DEFAULT '',
    codprovincia varchar DEFAULT '',
    coddistrito varchar DEFAULT '',
    urbanizacion varchar DEFAULT '',
    calle varchar DEFAULT '',
    idpais integer DEFAULT NULL,
    OUT rows_affected integer)
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO maestro.empresa (idestado, idusuario, ruc, nombrecomercial, razonsocial,
                                 coddepartamento, codprovincia, coddistrito, urbanizacion, calle, idpais)
    VALUES (coalesce(usp_empresa_ins.idestado, 1), coalesce(usp_empresa_ins.idusuario, 0),
            rtrim(usp_empresa_ins.ruc), coalesce(usp_empresa_ins.nombrecomercial, ''),
            coalesce(usp_empresa_ins.razonsocial, ''), coalesce(usp_empresa_ins.coddepartamento, ''),
            coalesce(usp_empresa_ins.codprovincia, ''), coalesce(usp_empresa_ins.coddistrito, ''),
            coalesce(usp_empresa_ins.urbanizacion, ''), coalesce(usp_empresa_ins.calle, ''),
            coalesce(usp_empresa_ins.idpais, (SELECT p.idpais FROM maestrogeneral.pais p WHERE p.codigo = 'PE')));
    GET DIAGNOSTICS rows_affected = ROW_COUNT;
END;
$$;

-- ADEmpresa.Actualizar: ExecuteNonQuery devuelve las filas actualizadas (0 si el id no existe).
CREATE OR REPLACE FUNCTION maestro.usp_empresa_upd(
    idempresa integer DEFAULT NULL,
    idestado integer DEFAULT NULL,
    idusuario integer DEFAULT NULL,
    ruc varchar DEFAULT NULL,
    nombrecomercial varchar DEFAULT NULL,
    razonsocial varchar DEFAULT NULL,
    coddepartamento varchar DEFAULT NULL,
    codprovincia varchar DEFAULT NULL,
    coddistrito varchar DEFAULT NULL,
    urbanizacion varchar DEFAULT NULL,
    calle varchar DEFAULT NULL,
    idpais integer DEFAULT NULL,
    OUT rows_affected integer)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE maestro.empresa e SET
        idestado        = coalesce(usp_empresa_upd.idestado, e.idestado),
        idusuario       = coalesce(usp_empresa_upd.idusuario, e.idusuario),
        ruc             = coalesce(rtrim(usp_empresa_upd.ruc), e.ruc),
        nombrecomercial = coalesce(usp_empresa_upd.nombrecomercial, e.nombrecomercial),
        razonsocial     = coalesce(usp_empresa_upd.razonsocial, e.razonsocial),
        coddepartamento = coalesce(usp_empresa_upd.coddepartamento, e.coddepartamento),
        codprovincia    = coalesce(usp_empresa_upd.codprovincia, e.codprovincia),
        coddistrito     = coalesce(usp_empresa_upd.coddistrito, e.coddistrito),
        urbanizacion    = coalesce(usp_empresa_upd.urbanizacion, e.urbanizacion),
        calle           = coalesce(usp_empresa_upd.calle, e.calle),
        idpais          = coalesce(usp_empresa_upd.idpais, e.idpais)
    WHERE e.idempresa = usp_empresa_upd.idempresa;
    GET DIAGNOSTICS rows_affected = ROW_COUNT;
END;
$$;

-----------------------------------------------------------------------------------------------
-- Traduccion de codigos: el codigo propio de la empresa (@Equivalencia) al del catalogo.
-- Sin equivalencia no hay fila (ExecuteScalar da "", que el codigo toma como "no registrado").
-----------------------------------------------------------------------------------------------

CREATE OR REPLACE FUNCTION maestro.fn_equivalencia(pmaestro varchar, pequivalencia varchar, pruc varchar)
RETURNS varchar
LANGUAGE sql STABLE AS $$
    SELECT q.codigo
    FROM maestro.equivalencia q
    JOIN maestro.empresa e ON e.idempresa = q.idempresa
    WHERE e.ruc = rtrim(pruc)
      AND q.maestro = pmaestro
      AND upper(q.equivalencia) = upper(rtrim(pequivalencia));
$$;

CREATE OR REPLACE FUNCTION maestro.usp_moneda_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.moneda c
    WHERE c.codigo = maestro.fn_equivalencia('Moneda', usp_moneda_lst_cod_xeq.equivalencia, usp_moneda_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipocomprobante_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipocomprobante c
    WHERE c.codigo = maestro.fn_equivalencia('TipoComprobante', usp_tipocomprobante_lst_cod_xeq.equivalencia, usp_tipocomprobante_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipocomprobante_lst_descripcion_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Descripcion" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.descripcion FROM maestrogeneral.tipocomprobante c
    WHERE c.codigo = maestro.fn_equivalencia('TipoComprobante', usp_tipocomprobante_lst_descripcion_xeq.equivalencia, usp_tipocomprobante_lst_descripcion_xeq.ruc);
$$;

-- LNTipoComprobante.Listar_Eq: la misma traduccion por IdEmpresa (primera columna = codigo).
CREATE OR REPLACE FUNCTION maestro.usp_eqtipocomprobante_lst(equivalencia varchar DEFAULT NULL, idempresa integer DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar, "Descripcion" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo, c.descripcion
    FROM maestro.equivalencia q
    JOIN maestrogeneral.tipocomprobante c ON c.codigo = q.codigo
    WHERE q.idempresa = usp_eqtipocomprobante_lst.idempresa
      AND q.maestro = 'TipoComprobante'
      AND upper(q.equivalencia) = upper(rtrim(usp_eqtipocomprobante_lst.equivalencia));
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipodocumentoidentidad_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipodocumentoidentidad c
    WHERE c.codigo = maestro.fn_equivalencia('TipoDocumentoIdentidad', usp_tipodocumentoidentidad_lst_cod_xeq.equivalencia, usp_tipodocumentoidentidad_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_unidadcomercial_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.unidadcomercial c
    WHERE c.codigo = maestro.fn_equivalencia('UnidadComercial', usp_unidadcomercial_lst_cod_xeq.equivalencia, usp_unidadcomercial_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipodocumentoreferencia_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipodocumentoreferencia c
    WHERE c.codigo = maestro.fn_equivalencia('TipoDocumentoReferencia', usp_tipodocumentoreferencia_lst_cod_xeq.equivalencia, usp_tipodocumentoreferencia_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipotributo_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipotributo c
    WHERE c.codigo = maestro.fn_equivalencia('TipoTributo', usp_tipotributo_lst_cod_xeq.equivalencia, usp_tipotributo_lst_cod_xeq.ruc);
$$;

-- Nombre del tributo (IGV, ISC, ...)
CREATE OR REPLACE FUNCTION maestro.usp_tipotributo_lst_descripcion_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Descripcion" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.descripcion FROM maestrogeneral.tipotributo c
    WHERE c.codigo = maestro.fn_equivalencia('TipoTributo', usp_tipotributo_lst_descripcion_xeq.equivalencia, usp_tipotributo_lst_descripcion_xeq.ruc);
$$;

-- Codigo internacional del tributo (VAT, EXC, FRE, OTH)
CREATE OR REPLACE FUNCTION maestro.usp_tipotributo_lst_codun_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("CodigoUN" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigoun FROM maestrogeneral.tipotributo c
    WHERE c.codigo = maestro.fn_equivalencia('TipoTributo', usp_tipotributo_lst_codun_xeq.equivalencia, usp_tipotributo_lst_codun_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_categoriatributo_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.categoriatributo c
    WHERE c.codigo = maestro.fn_equivalencia('CategoriaTributo', usp_categoriatributo_lst_cod_xeq.equivalencia, usp_categoriatributo_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_categoriatributo_lst_id_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("IdCategoriaTributo" integer)
LANGUAGE sql STABLE AS $$
    SELECT c.idcategoriatributo FROM maestrogeneral.categoriatributo c
    WHERE c.codigo = maestro.fn_equivalencia('CategoriaTributo', usp_categoriatributo_lst_id_xeq.equivalencia, usp_categoriatributo_lst_id_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipoafectacionigv_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipoafectacionigv c
    WHERE c.codigo = maestro.fn_equivalencia('TipoAfectacionIgv', usp_tipoafectacionigv_lst_cod_xeq.equivalencia, usp_tipoafectacionigv_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tiposistemaisc_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tiposistemaisc c
    WHERE c.codigo = maestro.fn_equivalencia('TipoSistemaISC', usp_tiposistemaisc_lst_cod_xeq.equivalencia, usp_tiposistemaisc_lst_cod_xeq.ruc);
$$;

CREATE OR REPLACE FUNCTION maestro.usp_tipooperacion_lst_cod_xeq(equivalencia varchar DEFAULT NULL, ruc varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.tipooperacion c
    WHERE c.codigo = maestro.fn_equivalencia('TipoOperacion', usp_tipooperacion_lst_cod_xeq.equivalencia, usp_tipooperacion_lst_cod_xeq.ruc);
$$;

-- ADMoneda.CodigoMoneda: el codigo si la moneda existe en el catalogo.
CREATE OR REPLACE FUNCTION maestrogeneral.usp_moneda_codigo_lst(codigo varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo FROM maestrogeneral.moneda c WHERE c.codigo = upper(rtrim(usp_moneda_codigo_lst.codigo));
$$;

-- ValidationDocument.ValidarDatosEstructura: expresion regular (Estructura) y nombre del tipo de
-- documento de identidad (@CODIGO, catalogo 06).
CREATE OR REPLACE FUNCTION maestrogeneral.usp_listvaltipocomprobante_lst(codigo varchar DEFAULT NULL)
RETURNS TABLE ("Codigo" varchar, "Descripcion" varchar, "Estructura" varchar)
LANGUAGE sql STABLE AS $$
    SELECT c.codigo, c.descripcion, c.estructura
    FROM maestrogeneral.tipodocumentoidentidad c
    WHERE upper(c.codigo) = upper(rtrim(usp_listvaltipocomprobante_lst.codigo));
$$;

-----------------------------------------------------------------------------------------------
-- Bloqueo temporal del comprobante (EvitarDuplicado en WSComprobante.Registrar)
-- Columna 0 (Resultado): 1 = no se pudo (ya esta en proceso / no estaba); columna 1 el mensaje.
-----------------------------------------------------------------------------------------------

CREATE OR REPLACE FUNCTION seguridad.usp_insertarcomprobantetemporal(
    ruc varchar DEFAULT '',
    tipocomprobante varchar DEFAULT '',
    serie varchar DEFAULT '',
    numero varchar DEFAULT '')
RETURNS TABLE ("Resultado" integer, "Mensaje" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vruc varchar := rtrim(coalesce(usp_insertarcomprobantetemporal.ruc, ''));
    vtipo varchar := upper(rtrim(coalesce(usp_insertarcomprobantetemporal.tipocomprobante, '')));
    vserie varchar := upper(rtrim(coalesce(usp_insertarcomprobantetemporal.serie, '')));
    vnumero varchar := rtrim(coalesce(usp_insertarcomprobantetemporal.numero, ''));
    vdoc varchar := vtipo || '-' || vserie || '-' || vnumero;
    vfilas integer;
BEGIN
    INSERT INTO seguridad.comprobantetemporal AS t (ruc, tipocomprobante, serie, numero)
    VALUES (vruc, vtipo, vserie, vnumero)
    ON CONFLICT ON CONSTRAINT comprobantetemporal_pkey DO NOTHING;
    GET DIAGNOSTICS vfilas = ROW_COUNT;

    IF vfilas = 0 THEN
        RETURN QUERY SELECT 1, ('El comprobante ' || vdoc || ' de la empresa ' || vruc
                                || ' se encuentra en proceso de registro.')::varchar;
    ELSE
        RETURN QUERY SELECT 0, ('Comprobante ' || vdoc || ' de la empresa ' || vruc
                                || ' registrado como temporal.')::varchar;
    END IF;
END;
$$;

CREATE OR REPLACE FUNCTION seguridad.usp_eliminarcomprobantetemporal(
    ruc varchar DEFAULT '',
    tipocomprobante varchar DEFAULT '',
    serie varchar DEFAULT '',
    numero varchar DEFAULT '')
RETURNS TABLE ("Resultado" integer, "Mensaje" varchar)
LANGUAGE plpgsql AS $$
DECLARE
    vruc varchar := rtrim(coalesce(usp_eliminarcomprobantetemporal.ruc, ''));
    vtipo varchar := upper(rtrim(coalesce(usp_eliminarcomprobantetemporal.tipocomprobante, '')));
    vserie varchar := upper(rtrim(coalesce(usp_eliminarcomprobantetemporal.serie, '')));
    vnumero varchar := rtrim(coalesce(usp_eliminarcomprobantetemporal.numero, ''));
    vdoc varchar := vtipo || '-' || vserie || '-' || vnumero;
    vfilas integer;
BEGIN
    DELETE FROM seguridad.comprobantetemporal t
    WHERE t.ruc = vruc AND t.tipocomprobante = vtipo AND t.serie = vserie AND t.numero = vnumero;
    GET DIAGNOSTICS vfilas = ROW_COUNT;

    IF vfilas = 0 THEN
        RETURN QUERY SELECT 1, ('No se encontro el comprobante temporal ' || vdoc || ' de la empresa '
                                || vruc || '.')::varchar;
    ELSE
        RETURN QUERY SELECT 0, ('Comprobante temporal ' || vdoc || ' de la empresa ' || vruc
                                || ' eliminado.')::varchar;
    END IF;
END;
$$;
