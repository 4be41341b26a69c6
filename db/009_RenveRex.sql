-- ===================================================================================================
-- Loans (prestamos): the journal (Diario) and its transaction codes with their counters, the
-- processes and their state matrix, products, usury rates, applications, loans and their plans.
-- Callers: RenveRex (Caja, Movimiento, RNProceso, PRSTSM, FRNKatios), WE8Generales (RNDiario,
-- RNGeneral), Prestamos, and Motor2, CausacionMX, Contable and WE7Fachada over the same tables.
-- A table's company key is IdKatios; where the code also reads it as IdLorrinix, that column is
-- the same value (generated).
-- ===================================================================================================

-- Transaction codes (TRX): their counters (SPObtenerCtivo), CodCtivo (the kind of counter, 4 and
-- 6 are posted without an account) and the novelty template copied into each journal entry.
CREATE TABLE IF NOT EXISTS "TRX" (
    "IdKatios"        varchar(20) NOT NULL,
    "IdTrx"           varchar(20) NOT NULL,
    "Descripcion"     varchar(200),
    "CodCtivo"        integer     NOT NULL DEFAULT 0,
    "Ctivo"           bigint      NOT NULL DEFAULT 0,
    "CtivoFondeador"  bigint      NOT NULL DEFAULT 0,
    "XMLNovedad"      text,
    "IdLorrinix"      varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "IdTrx")
);

-- The journal: one row a transaction (Movimiento.crearTransaccionDiario); IdDiario comes from the
-- counter of TRX 0803.
CREATE TABLE IF NOT EXISTS "Diario" (
    "IdKatios"        varchar(20) NOT NULL,
    "IdDiario"        bigint      NOT NULL,
    "Tasa"            numeric(18,6) DEFAULT 0,
    "FechaEfectiva"   timestamp,
    "FechaDia"        timestamp,
    "TDoc"            varchar(30),
    "NDoc"            varchar(30),
    "IdTrx"           varchar(20),
    "IdTrxEstado"     varchar(20),
    "Valor"           numeric(18,2) DEFAULT 0,
    "Cuenta"          varchar(30),
    "Nombre"          varchar(200),
    "Memo"            varchar(256),
    "Categoria"       text,
    "Ref2"            varchar(200),
    "Dato1"           varchar(200),
    "Dato2"           varchar(200),
    "Dato3"           varchar(200),
    "Ctivo"           bigint,
    "CodCtivo"        integer,
    "IPOrigen"        varchar(50),
    "Observacion"     text,
    "THerencia"       varchar(5),
    "IdSeguimiento"   varchar(30),
    "XMLGIRO"         text,
    "KAsociada"       varchar(30),
    "APLPagoAnterior" text,         -- RNPagos.procesarPagoWeb: the payment applied before
    "XMLNovedad"      text,
    "IdLorrinix"      varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "IdDiario")
);

-- Processes (TProcesos: one a process instance, by IDProceso and Ctivo), their history
-- (TDetalleProcesos), assignments, and the matrix of allowed state changes (TMatrizProceso).
CREATE TABLE IF NOT EXISTS "TProcesos" (
    "IDKatios"          varchar(20) NOT NULL,
    "IDProceso"         varchar(50) NOT NULL,
    "Ctivo"             varchar(50) NOT NULL,
    "CodCtivo"          varchar(20) NOT NULL DEFAULT '0',
    "Estado"            varchar(50),
    "SubEstado"         varchar(50),
    "EstadoGeneral"     varchar(50),
    "FechaHoraCreacion" timestamp,
    "FechaHoraEstado"   timestamp,
    "FechaHoraUsuario"  timestamp,
    "FTerminado"        timestamp,
    "PRPrioridad"       varchar(20),
    "TDoc"              varchar(30),
    "NDoc"              varchar(30),
    "EnUso"             varchar(5) DEFAULT '0',
    "IdLorrinix"        varchar(20) GENERATED ALWAYS AS ("IDKatios") STORED,
    PRIMARY KEY ("IDKatios", "IDProceso", "Ctivo", "CodCtivo")
);
CREATE TABLE IF NOT EXISTS "TDetalleProcesos" (
    "Id"           bigserial PRIMARY KEY,
    "IDKatios"     varchar(20) NOT NULL,
    "IDProceso"    varchar(50) NOT NULL,
    "CTivo"        varchar(50) NOT NULL,
    "CodCtivo"     varchar(20) DEFAULT '0',
    "Estado"       varchar(50),
    "SubEstado"    varchar(50),
    "EstadoPre"    varchar(50),
    "SubEstadoPre" varchar(50),
    "FechaHoraIni" timestamp,
    "FechaHoraFin" timestamp,
    "TDoc"         varchar(30),
    "NDoc"         varchar(30),
    "IDDiario"     varchar(30)
);
CREATE TABLE IF NOT EXISTS "asignaciones" (
    "Id"        bigserial PRIMARY KEY,
    "IDKatios"  varchar(20) NOT NULL,
    "IDProceso" varchar(50) NOT NULL,
    "CTivo"     varchar(50) NOT NULL,
    "Fecha"     timestamp,
    "Estado"    varchar(50),
    "TDoc"      varchar(30),
    "NDoc"      varchar(30),
    "IDDiario"  varchar(30)
);
-- One row an allowed change: from (EstOrigen, SubEstadoOri) to (EstDestino, SubEstadoDes); the
-- initial state of a process has an empty origin. TRX is the transaction the change posts.
CREATE TABLE IF NOT EXISTS "TMatrizProceso" (
    "IDKatios"      varchar(20) NOT NULL,
    "IDProceso"     varchar(50) NOT NULL,
    "EstOrigen"     varchar(50) NOT NULL DEFAULT '',
    "SubEstadoOri"  varchar(50) NOT NULL DEFAULT '',
    "EstDestino"    varchar(50) NOT NULL,
    "SubEstadoDes"  varchar(50) NOT NULL,
    "EstadoGeneral" varchar(50) DEFAULT 'PROCESO',
    "Accion"        varchar(50),
    "TRX"           varchar(20),
    "RETUsuario"    varchar(10),
    "Notificacion"  varchar(10),
    "IdLorrinix"    varchar(20) GENERATED ALWAYS AS ("IDKatios") STORED,
    PRIMARY KEY ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes")
);

-- Usury rates in force between two dates (getUsuraActual).
CREATE TABLE IF NOT EXISTS "Usura" (
    "IdKatios"   varchar(20) NOT NULL,
    "FechaI"     date        NOT NULL,
    "FechaF"     date        NOT NULL,
    "Valor"      numeric(10,4) NOT NULL,
    "IdLorrinix" varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "FechaI")
);

-- Loan products of a company: their configuration documents are text columns (the code loads
-- them from the row's attributes); TrxsPPal is xml (read as the row's child element).
CREATE TABLE IF NOT EXISTS "ProductosxFondo" (
    "IdKatios"          varchar(20)  NOT NULL,
    "Nombre"            varchar(50)  NOT NULL,
    "Tipo"              varchar(20),
    "Ctivo"             bigint       DEFAULT 0,
    "mora"              numeric(10,4),
    "Observ1"           varchar(200),
    "Observ2"           varchar(200),
    "ctaIntCorrientes"  varchar(30),
    "ctaIntMora"        varchar(30),
    "ctaSeguros"        varchar(30),
    "CtaOtros"          varchar(30),
    "Documentos"        text,
    "Capturas"          text,
    "Email"             varchar(150),
    "Linea"             varchar(50),
    "IUAdministrativo"  varchar(30),
    "Clasificacion"     varchar(50),
    "CExtras"           text,
    "SEGFactor"         numeric(18,6),
    "SEGTApl"           varchar(20),
    "ICorrientes"       varchar(20),
    "FAdministrativos"  varchar(20),
    "PorcAdmin"         numeric(18,6),
    "ValorAdmin"        numeric(18,2),
    "FAdminIncluido"    varchar(10),
    "CDinamicas"        text,
    "TiposAmortizacion" text,
    "XMLCC"             text,
    "Trxs"              text,
    "TrxsPPal"          xml,
    "TrxAux"            text,
    "TRXDefinicion"     text,
    "xAPLPago"          text,
    "Administrativos"   text,
    "ADICIONALES"       text,
    "MetodologiaCompra" varchar(50),
    "IdSiglaPrd"        varchar(20),
    "IdLorrinix"        varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "Nombre")
);

-- ----- procedures -----

-- SPObtenerCtivo (RNGeneral.get_CtivoFondo, Movimiento.crearTransaccionDiario): takes the next
-- number of a transaction's counter and answers it as (CodCtivo, Ctivo), read as Col0 and Col1.
-- A code not yet used starts its counter at 1.
CREATE OR REPLACE FUNCTION "SPObtenerCtivo"("IdKatios" varchar, "IdTrx" varchar)
RETURNS TABLE("CodCtivo" integer, "Ctivo" bigint) LANGUAGE sql AS $$
INSERT INTO "TRX" AS t ("IdKatios", "IdTrx", "Ctivo") VALUES ($1, $2, 1)
ON CONFLICT ("IdKatios", "IdTrx") DO UPDATE SET "Ctivo" = t."Ctivo" + 1
RETURNING t."CodCtivo", t."Ctivo" $$;

-- SPObtenerCtivoCta: the same counter, for a transaction posted on an account.
CREATE OR REPLACE FUNCTION "SPObtenerCtivoCta"("IdKatios" varchar, "IdTrx" varchar, "Cuenta" varchar)
RETURNS TABLE("CodCtivo" integer, "Ctivo" bigint) LANGUAGE sql AS $$
SELECT * FROM "SPObtenerCtivo"($1, $2) $$;

-- SPObtenerCtivoFondeador (RNGeneral.get_CtivoFondondeador): the funder's own counter of a
-- transaction, answered as (Codigo, Ctivo).
CREATE OR REPLACE FUNCTION "SPObtenerCtivoFondeador"("IdKatios" varchar, "IdTrx" varchar)
RETURNS TABLE("CodCtivo" integer, "Ctivo" bigint) LANGUAGE sql AS $$
INSERT INTO "TRX" AS t ("IdKatios", "IdTrx", "CtivoFondeador") VALUES ($1, $2, 1)
ON CONFLICT ("IdKatios", "IdTrx") DO UPDATE SET "CtivoFondeador" = t."CtivoFondeador" + 1
RETURNING t."CodCtivo", t."CtivoFondeador" $$;

-- SP_GETProcesosEmpresa (empresa_ProcesosV2): a process's state matrix as
-- <PRO IDProceso><ESTADO EstOrigen><SUBESTADO SubEstadoOri><DESTINO .../></SUBESTADO></ESTADO></PRO>;
-- the initial state's DESTINO has SORIGEN=''.
CREATE OR REPLACE FUNCTION "SP_GETProcesosEmpresa"("IdLorrinix" varchar, "Tipo" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PRO", xmlattributes(p."IDProceso" AS "IDProceso"),
       (SELECT xmlagg(xmlelement(name "ESTADO", xmlattributes(e."EstOrigen" AS "EstOrigen"),
               (SELECT xmlagg(xmlelement(name "SUBESTADO", xmlattributes(s."SubEstadoOri" AS "SubEstadoOri"),
                       (SELECT xmlagg(xmlelement(name "DESTINO", xmlattributes(m."SubEstadoOri" AS "SORIGEN", m."EstDestino" AS "EstDestino",
                                   m."SubEstadoDes" AS "SubEstadoDes", m."EstadoGeneral" AS "EstadoGeneral", m."Accion" AS "Accion", m."TRX" AS "TRX")))
                          FROM "TMatrizProceso" m WHERE m."IDKatios" = p."IDKatios" AND m."IDProceso" = p."IDProceso"
                           AND m."EstOrigen" = e."EstOrigen" AND m."SubEstadoOri" = s."SubEstadoOri")))
                  FROM (SELECT DISTINCT m."SubEstadoOri" FROM "TMatrizProceso" m WHERE m."IDKatios" = p."IDKatios"
                         AND m."IDProceso" = p."IDProceso" AND m."EstOrigen" = e."EstOrigen") s)))
          FROM (SELECT DISTINCT m."EstOrigen" FROM "TMatrizProceso" m WHERE m."IDKatios" = p."IDKatios" AND m."IDProceso" = p."IDProceso") e))::text
FROM (SELECT DISTINCT "IDKatios", "IDProceso" FROM "TMatrizProceso" WHERE "IDKatios" = $1 AND "IDProceso" = $2) p $$;

-- ----- demo rows of DEMO -----
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo") VALUES
    ('DEMO', '0803', 'Consecutivo del diario', 0),
    ('DEMO', '0804', 'Consecutivo de cuentas de prestamo', 0),
    ('DEMO', '0055', 'Creacion de solicitud', 4),
    ('DEMO', '0801', 'Creacion de prestamo', 4),
    ('DEMO', '0802', 'Cambio de estado de prestamo', 4),
    ('DEMO', '5006', 'Creacion del plan', 6)
ON CONFLICT DO NOTHING;

INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'SOLICITUDES', '', '', 'RADICACION', 'RADICADA', 'PROCESO', 'CREAR', '0055'),
    ('DEMO', 'SOLICITUDES', 'RADICACION', 'RADICADA', 'DESEMBOLSO', 'PORDESEMBOLSAR', 'PROCESO', 'CTPD', '0802'),
    ('DEMO', 'TRAMITE', '', '', 'TRAMITE', 'CREADO', 'PROCESO', 'CREAR', '0802'),
    ('DEMO', 'TRAMITE', 'TRAMITE', 'CREADO', 'VIGENTE', 'DESEMBOLSADO', 'PROCESO', 'DESEMBOLSAR', '0802')
ON CONFLICT DO NOTHING;

INSERT INTO "Usura" ("IdKatios", "FechaI", "FechaF", "Valor") VALUES
    ('DEMO', '2020-01-01', '2099-12-31', 3.2275)
ON CONFLICT DO NOTHING;

INSERT INTO "ProductosxFondo" ("IdKatios", "Nombre", "Tipo", "Ctivo", "mora", "Clasificacion", "Linea", "Documentos", "XMLCC", "Trxs", "TrxsPPal", "xAPLPago") VALUES
    ('DEMO', 'LIBRANZA', 'FIJA', 0, 2.5, 'CONSUMO', 'LIBRANZA',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/><DOC FORMA="WEB" NOMBRE="DESPRENDIBLE" DESCRIPCION="Desprendible de nomina"/><DOC FORMA="OFICINA" NOMBRE="PAGARE" DESCRIPCION="Pagare firmado"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO VENDER="true"><CUENTAS FILTRO="TIPO=''AHORROS''" VENDER="true"/></DESEMBOLSO></DEFINICION>',
     '<TRXS><TRX TRX="CATEGORIAPRESTAMO" VALOR="CONSUMO"/></TRXS>',
     '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/><TRX TRX="CAMBIOESTADO" IDTRX="0802"/></TRXS>',
     '<PAGOS USURA="1" ORDEN="MORA,INTERES,CAPITAL"/>'),
    ('DEMO', 'MICROCREDITO', 'FIJA', 0, 2.0, 'MICROCREDITO', 'MICRO',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO><CUENTAS FILTRO="TIPO=''CORRIENTE''"/></DESEMBOLSO></DEFINICION>',
     '<TRXS/>', '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/></TRXS>', '<PAGOS USURA="0"/>')
ON CONFLICT DO NOTHING;

-- ===== ServGenerales' domain (servgen): system users, profiles, company parameters, reason codes =====
-- UsuariosSistema: the company's system users (a person of Personas with a profile); callers:
-- RenveRex Personas.Lista and SP_GetUsuarioSistema, WE8Generales' login.
CREATE TABLE IF NOT EXISTS "UsuariosSistema" (
    "IdKatios"      varchar(20) NOT NULL,
    "TDoc"          varchar(5)  NOT NULL,
    "NDoc"          varchar(30) NOT NULL,
    "NomPerfil"     varchar(50),
    "PerfilProcesos" varchar(50),
    "Oficina"       integer     DEFAULT 0,
    "Cargo"         varchar(100),
    "Estado"        integer     DEFAULT 1,
    "PerCausales"   varchar(200),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- Perfiles: the company's profiles (WE8Generales Perfil, RenveRex Personas.Lista).
CREATE TABLE IF NOT EXISTS "Perfiles" (
    "IdKatios"      varchar(20) NOT NULL,
    "NomPerfil"     varchar(50) NOT NULL,
    "Nivel"         integer     DEFAULT 1,
    "PaginaHome"    varchar(200),
    "TipoPerfil"    varchar(20),
    "IdLorrinix"    varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "NomPerfil")
);

-- TBLParametros: the parameter lists of each company by group (WE8Generales TblParametros,
-- RenveRex FRNKatios); the rows of the company TECFINANZAS are the application's own.
CREATE TABLE IF NOT EXISTS "TBLParametros" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Grupo"         varchar(20)  NOT NULL,
    "Nivel"         varchar(20)  NOT NULL,
    "Descripcion"   varchar(200),
    "Valor"         varchar(500),
    "IdLorrinix"    varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "Grupo", "Nivel")
);

-- Causales: the company's reason codes; CausalesXProceso: those marked on one consecutive (a
-- loan, an application) by RNCausales.GuardarCausales, read by RenveRex's process boards.
CREATE TABLE IF NOT EXISTS "Causales" (
    "IdKatios"      varchar(20)  NOT NULL,
    "CNo"           integer      NOT NULL,
    "Descripcion"   varchar(200) NOT NULL,
    "Producto"      varchar(20)  DEFAULT '',
    "TipoDetalle"   varchar(20)  DEFAULT '',
    PRIMARY KEY ("IdKatios", "CNo")
);
CREATE TABLE IF NOT EXISTS "CausalesXProceso" (
    "IdKatios"      varchar(20)  NOT NULL,
    "CNo"           integer      NOT NULL,
    "Ctivo"         varchar(30)  NOT NULL,
    "CPObservacion" varchar(1000),
    "CPDetalle"     varchar(1000),
    "CPEstado"      varchar(20),
    "CPNivelEstado" integer,
    "TDoc"          varchar(5),
    "NDoc"          varchar(30),
    "IdProceso"     varchar(20),
    "FechaC"        timestamp    DEFAULT now(),
    "FechaA"        timestamp    DEFAULT now(),
    PRIMARY KEY ("IdKatios", "CNo", "Ctivo")
);

-- SP_GetCausales: the company's reason codes, of the product when one is given and among the
-- user's permitted ones (PerCausales, numbers split by commas) when given, as CAUSALES elements.
CREATE OR REPLACE FUNCTION "SP_GetCausales"("IdKatios" varchar, "Producto" varchar DEFAULT '', "PerCausales" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "CAUSALES", xmlattributes(c."CNo" AS "NoCausal", c."Descripcion" AS "Descripcion", c."TipoDetalle" AS "TipoDetalle"))
    FROM "Causales" c
    WHERE c."IdKatios" = $1
      AND (coalesce($2, '') = '' OR c."Producto" IN ('', $2))
      AND (coalesce($3, '') = '' OR c."CNo"::text = ANY (string_to_array(replace($3, ' ', ''), ',')))
    ORDER BY c."CNo"
$$;

-- Demo rows of the company DEMO.
INSERT INTO "Perfiles" ("IdKatios", "NomPerfil", "Nivel", "PaginaHome", "TipoPerfil") VALUES
    ('DEMO', 'ADMINISTRADOR', 1, 'home/admin', '1'),
    ('DEMO', 'ASESOR', 2, 'home/asesor', '2')
ON CONFLICT DO NOTHING;
INSERT INTO "TBLParametros" ("IdKatios", "Grupo", "Nivel", "Descripcion", "Valor") VALUES
    ('DEMO', '1', '1', 'Cedula de ciudadania', 'CC'),
    ('DEMO', '1', '3', 'NIT', 'NIT'),
    ('DEMO', '1', '5', 'Pasaporte', 'PA'),
    ('TECFINANZAS', '1', '1', 'Cedula de ciudadania', 'CC'),
    ('TECFINANZAS', '1', '3', 'NIT', 'NIT')
ON CONFLICT DO NOTHING;
INSERT INTO "Causales" ("IdKatios", "CNo", "Descripcion", "Producto") VALUES
    ('DEMO', 1, 'Documentos incompletos', ''),
    ('DEMO', 2, 'Capacidad de pago insuficiente', ''),
    ('DEMO', 3, 'Cliente desiste', '')
ON CONFLICT DO NOTHING;


-- The stored password is WE7EncCLV's digest (EncClv.EncripcionClave): the SHA-256 of its UTF-8
-- text in upper-case hex, as Personas.PERCLVENC holds it.
CREATE OR REPLACE FUNCTION "fnDigestoClave"("Clave" varchar) RETURNS varchar LANGUAGE sql IMMUTABLE AS $$
    SELECT upper(encode(sha256(convert_to(coalesce($1, ''), 'UTF8')), 'hex'))
$$;

-- SP_LoginPersonaReglas (RenveRex Personas, the WE8 login): RES Codigo 0 when the system user's
-- stored digest is that of the password given; 1 for an unknown or inactive user, 2 for a wrong
-- password.
CREATE OR REPLACE FUNCTION "SP_LoginPersonaReglas"("IdKatios" varchar, "TDoc" varchar, "NDoc" varchar,
    "ClaveIn" varchar, "ClaveEncIn" varchar DEFAULT NULL)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RES", xmlattributes(r.c AS "Codigo", r.d AS "Descripcion", $2 AS "TDoc", $3 AS "NDoc"))
    FROM (SELECT CASE WHEN p."NDoc" IS NULL OR u."NDoc" IS NULL OR u."Estado" <> 1 THEN 1
                      WHEN p."PERCLVENC" = "fnDigestoClave"($4) THEN 0 ELSE 2 END AS c,
                 CASE WHEN p."NDoc" IS NULL OR u."NDoc" IS NULL OR u."Estado" <> 1 THEN 'Usuario no existe o inactivo'
                      WHEN p."PERCLVENC" = "fnDigestoClave"($4) THEN 'Ingreso exitoso' ELSE 'Usuario o clave incorrectos' END AS d
          FROM (SELECT 1) x
          LEFT JOIN "Personas" p ON p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3
          LEFT JOIN "UsuariosSistema" u ON u."IdKatios" = p."IdKatios" AND u."TDoc" = p."TDoc" AND u."NDoc" = p."NDoc") r
$$;

-- SP_GetUsuarioSistema: the system user with its person's name and its profile, as USU (WE8Generales,
-- called with @IdLorrinix) or UsuarioSistema (RenveRex, called with @IdKatios).
CREATE OR REPLACE FUNCTION "SP_GetUsuarioSistema"("IdLorrinix" varchar DEFAULT NULL, "TDOC" varchar DEFAULT NULL,
    "Ndoc" varchar DEFAULT NULL, "IdKatios" varchar DEFAULT NULL)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT CASE WHEN $1 IS NULL THEN replace(x::text, '<USU ', '<UsuarioSistema ')::xml ELSE x END
    FROM (SELECT xmlelement(name "USU", xmlattributes(u."TDoc" AS "TDOC", u."NDoc" AS "NDOC", p."Nombres" AS "NOMBRES", p."Email" AS "EMAIL",
                 u."IdKatios" AS "idKatios", u."IdKatios" AS "IDKATIOS", k."Empresa" AS "NOMBREEMPRESAA", u."IdKatios" AS "EMPRESAA",
                 u."NomPerfil" AS "NOMBREPERFIL", f."TipoPerfil" AS "TIPOPERFIL", f."PaginaHome" AS "PAGINAHOME",
                 u."Cargo" AS "Cargo", u."Estado" AS "Estado", u."Oficina" AS "OFICINA", u."PerCausales" AS "PERCAUSALES")) AS x
          FROM "UsuariosSistema" u
          JOIN "Personas" p ON p."IdKatios" = u."IdKatios" AND p."TDoc" = u."TDoc" AND p."NDoc" = u."NDoc"
          LEFT JOIN "Perfiles" f ON f."IdKatios" = u."IdKatios" AND f."NomPerfil" = u."NomPerfil"
          LEFT JOIN "Katios" k ON k."IdKatios" = u."IdKatios"
          WHERE u."IdKatios" = coalesce($1, $4) AND u."TDoc" = $2 AND u."NDoc" = $3) s
$$;


-- ValidaAuthByToken: the person whose key (Personas.IdKey) is the token, as USUARIO with TDOC and
-- NDOC; an unknown token is refused.
CREATE OR REPLACE FUNCTION "ValidaAuthByToken"("IDKATIOS" varchar, "TOKEN" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY SELECT xmlelement(name "USUARIO", xmlattributes(p."TDoc" AS "TDOC", p."NDoc" AS "NDOC", p."Nombres" AS "NOMBRES"))
        FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND coalesce("TOKEN", '') <> '' AND p."IdKey" = "TOKEN";
    IF NOT FOUND THEN
        RAISE EXCEPTION 'Token no valido';
    END IF;
END $$;


-- SECOpciones: the company's menu options and buttons (a tree by IdPadre); SECOpcionesXPerfil:
-- those each profile has, with its authorisation document (RNGral.CRUD_SecOpcionesMenuxPerfil,
-- RenveRex's profile copy).
CREATE TABLE IF NOT EXISTS "SECOpciones" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdSec"         varchar(20)  NOT NULL,
    "Descripcion"   varchar(200) NOT NULL,
    "Tipo"          varchar(20)  NOT NULL,
    "IdPadre"       varchar(20),
    "Aplicacion"    varchar(20),
    "Url"           varchar(200),
    "Orden"         integer DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdSec")
);
CREATE TABLE IF NOT EXISTS "SECOpcionesXPerfil" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NomPerfil"     varchar(50)  NOT NULL,
    "IdSec"         varchar(20)  NOT NULL,
    "Tipo"          varchar(20),
    "Seleccion"     varchar(10),
    "JAutorizacion" text,
    "IdLorrinix"    varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "NomPerfil", "IdSec")
);
