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
    "TipoTRX"         varchar(10),  -- M3's ReversoM3.UpdateDiarioARV: RV once the entry is reversed
    "IdReverso"       varchar(30),  -- M3's ReversoM3.UpdateDiarioARV: the entry that reversed it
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
