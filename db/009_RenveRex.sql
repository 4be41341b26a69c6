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
    "PagoCuota"         text,
    "MetodologiaCompra" varchar(50),
    "IdSiglaPrd"        varchar(20),
    "IdLorrinix"        varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "Nombre")
);

-- A loan's charges (administrative, per instalment, co-debtors) by TipoCargo and Nombre.
CREATE TABLE IF NOT EXISTS "PrestamosCargos" (
    "IdKatios"       varchar(20) NOT NULL,
    "IdPrestamo"     varchar(30) NOT NULL,
    "TipoCargo"      varchar(30) NOT NULL,
    "Nombre"         varchar(100) NOT NULL,
    "Valor"          numeric(18,2) DEFAULT 0,
    "FinIncluido"    integer DEFAULT 0,
    "Metodo"         varchar(30),
    "Cuenta"         varchar(30),
    "Sigla"          varchar(30),
    "Metodologia"    varchar(30),
    "Regla"          varchar(100),
    "Activo"         integer DEFAULT 1,
    "Orden"          integer DEFAULT 0,
    "Descripcion"    varchar(200),
    "ValorCargo"     numeric(18,2),
    "AplicaAmortVar" varchar(10),
    "XMLConfig"      text,
    "IdLorrinix"     varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "IdPrestamo", "TipoCargo", "Nombre")
);

-- Loans: one row a loan (SP_ADDPRESTAMO), its conditions, state and balances. IdPrestamo is the
-- number of the loan's account. Prstms is the same table under the name the other code uses.
CREATE TABLE IF NOT EXISTS "Prestamos" (
    "IdKatios"            varchar(20) NOT NULL,
    "IdPrestamo"          bigint      NOT NULL,
    "TDoc"                varchar(30),
    "NDoc"                varchar(30),
    "Descripcion"         varchar(200),
    "IdTipoPrestamo"      varchar(20),
    "FechaCreacion"       date,
    "FechaInicial"        date,
    "FechaDesembolso"     date,
    "CapitalSolicitado"   numeric(18,2),
    "CapitalInicial"      numeric(18,2),
    "Interes"             numeric(18,6),
    "Plazo"               integer,
    "IdEstado"            varchar(30),
    "Solidarios"          text,
    "Producto"            varchar(50),
    "Ctivo"               numeric(18,0),
    "Linea"               varchar(50),
    "CExtras"             text,
    "Empresa"             varchar(100),
    "Asociado1"           varchar(100),
    "Asociado2"           varchar(100),
    "Asociado3"           varchar(100),
    "TDocPagaduria"       varchar(30),
    "NDocPagaduria"       varchar(30),
    "TDocFondeador"       varchar(30),
    "NDocFondeador"       varchar(30),
    "Solicitud"           varchar(30),
    "SubEstado"           varchar(30),
    "PGCodigo"            varchar(30),
    "OFCodigo"            numeric(18,0),
    "KAsociada"           varchar(30),
    "Comercial"           varchar(60),
    "Parametros"          text,
    "Ccausadas"           integer DEFAULT 0,
    "Cpagadas"            integer DEFAULT 0,
    "Cvencidas"           integer DEFAULT 0,
    "SaldoAFavor"         numeric(18,2) DEFAULT 0,
    "ValorCuotaCorriente" numeric(18,2),
    "ValorCuotaTotal"     numeric(18,2),
    "FechaUltimoPago"     date,
    "CapitalVencido"      numeric(18,2) DEFAULT 0,
    "DiasIncorporacion"   integer DEFAULT 0,
    "MetodoIncorporacion" text,
    "IdProyectoVenta"     varchar(30),
    "SaldoCapital"        numeric(18,2),
    "Impuestos"           text,
    "XSolicitud"          xml,
    "IdLorrinix"          varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "IdPrestamo")
);
CREATE OR REPLACE VIEW "Prstms" AS SELECT * FROM "Prestamos";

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

-- SP_ADDPRESTAMO (FRNKatios.addPrestamos): writes the loan with its conditions and first balances.
CREATE OR REPLACE PROCEDURE "SP_ADDPRESTAMO"("IdKatios" varchar, "NDoc" varchar, "TDoc" varchar, "IdPrestamo" bigint, "Descripcion" varchar,
    "IdTipoPrestamo" varchar, "FechaCreacion" date, "FechaInicial" date, "FechaDesembolso" date, "CapitalSolicitado" numeric,
    "CapitalInicial" numeric, "Interes" numeric, "Plazo" integer, "IdEstado" varchar, "Solidarios" text, "Producto" text, "Ctivo" numeric,
    "Linea" varchar, "CExtras" text, "Empresa" varchar, "Asociado1" varchar, "Asociado2" varchar, "Asociado3" varchar,
    "TDocPagaduria" varchar, "NDocPagaduria" varchar, "TDocFondeador" varchar, "NDocForndedador" varchar, "Solicitud" varchar,
    "SubEstado" varchar, "PGCodigo" varchar, "OFCodigo" numeric, "KAsociada" varchar, "Comercial" varchar, "Parametros" text,
    "Ccausadas" integer, "Cpagadas" integer, "Cvencidas" integer, "SaldoAFavor" numeric, "ValorCuotaCorriente" numeric,
    "ValorCuotaTotal" numeric, "FechaUltimoPago" date, "CapitalVencido" numeric, "DiasIncorporacion" integer,
    "MetodoIncorporacion" text, "IdProyectoVenta" varchar, "SaldoCapital" numeric, "Impuestos" text, "XSolicitud" xml)
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "Prestamos" VALUES ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "IdTipoPrestamo", "FechaCreacion", "FechaInicial",
        "FechaDesembolso", "CapitalSolicitado", "CapitalInicial", "Interes", "Plazo", "IdEstado", "Solidarios", "Producto", "Ctivo", "Linea",
        "CExtras", "Empresa", "Asociado1", "Asociado2", "Asociado3", "TDocPagaduria", "NDocPagaduria", "TDocFondeador", "NDocForndedador",
        "Solicitud", "SubEstado", "PGCodigo", "OFCodigo", "KAsociada", "Comercial", "Parametros", coalesce("Ccausadas", 0), coalesce("Cpagadas", 0),
        coalesce("Cvencidas", 0), coalesce("SaldoAFavor", 0), "ValorCuotaCorriente", "ValorCuotaTotal", "FechaUltimoPago", coalesce("CapitalVencido", 0),
        coalesce("DiasIncorporacion", 0), "MetodoIncorporacion", "IdProyectoVenta", coalesce("SaldoCapital", "CapitalInicial"), "Impuestos", "XSolicitud");
END $$;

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

INSERT INTO "ProductosxFondo" ("IdKatios", "Nombre", "Tipo", "Ctivo", "mora", "Clasificacion", "Linea", "Documentos", "XMLCC", "Trxs", "TrxsPPal", "xAPLPago", "PagoCuota") VALUES
    ('DEMO', 'LIBRANZA', 'FIJA', 0, 2.5, 'CONSUMO', 'LIBRANZA',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/><DOC FORMA="WEB" NOMBRE="DESPRENDIBLE" DESCRIPCION="Desprendible de nomina"/><DOC FORMA="OFICINA" NOMBRE="PAGARE" DESCRIPCION="Pagare firmado"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO VENDER="true"><CUENTAS FILTRO="TIPO=''AHORROS''" VENDER="true"/></DESEMBOLSO></DEFINICION>',
     '<TRXS><TRX TRX="CATEGORIAPRESTAMO" VALOR="CONSUMO"/></TRXS>',
     '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/><TRX TRX="CAMBIOESTADO" IDTRX="0802"/></TRXS>',
     '<PAGOS USURA="1" ORDEN="MORA,INTERES,CAPITAL"/>',
     '<PGCUOTA><PCUOTA NOMBRE="Capital" ACTIVO="true"/><PCUOTA NOMBRE="Intereses" ACTIVO="true"/></PGCUOTA>'),
    ('DEMO', 'MICROCREDITO', 'FIJA', 0, 2.0, 'MICROCREDITO', 'MICRO',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO><CUENTAS FILTRO="TIPO=''CORRIENTE''"/></DESEMBOLSO></DEFINICION>',
     '<TRXS/>', '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/></TRXS>', '<PAGOS USURA="0"/>',
     '<PGCUOTA><PCUOTA NOMBRE="Capital" ACTIVO="true"/><PCUOTA NOMBRE="Intereses" ACTIVO="true"/></PGCUOTA>')
ON CONFLICT DO NOTHING;

-- ===================================================================================================
-- Persons (personas): the person, its natural or legal details, occupation and finances, contacts,
-- addresses, bank accounts, references, sales agents and their offices, person types.
-- Callers: Personas (RNPersona, RNReferencias, RNPerxTipo), RenveRex (FRNKatios, NPersona),
-- Documentos, Prestamos, M3 and ServGenerales read them by IdKatios, TDoc and NDoc.
-- ===================================================================================================
CREATE TABLE IF NOT EXISTS "Personas" (
    "IdKatios"             varchar(20)  NOT NULL,
    "TDoc"                 varchar(5)   NOT NULL,
    "NDoc"                 varchar(30)  NOT NULL,
    "Nombres"              varchar(200),
    "Apellidos"            varchar(200),
    "NOMBRECORTO"          varchar(100),
    "Celular"              varchar(30),
    "Email"                varchar(150),
    "TipoPersona"          varchar(20),
    "IdKey"                varchar(60),
    "CiuDoc"               varchar(30),
    "Clave"                varchar(200),
    "IdTercero"            varchar(30),
    "PERCodigoLector"      varchar(200),
    "PERFechaExpedicion"   varchar(30),
    "Estado"               varchar(5)   DEFAULT '1',
    "PERIdUsuarioValidado" varchar(5),
    "RecibirInformacion"   varchar(5),
    "FechaInscripcion"     timestamp    DEFAULT now(),
    "PERDocDane"           varchar(30),
    "Perfil"               varchar(50),
    "Tipo"                 varchar(10),
    "PERCLVENC"            varchar(200),
    "PERCLVFECHA"          timestamp,
    "CambioClave"          varchar(5),
    "CodigoRecuperacion"   varchar(200),
    "IdLorrinix"           varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "PNGeneral" (
    "IdKatios"           varchar(20) NOT NULL,
    "TDoc"               varchar(5)  NOT NULL,
    "NDoc"               varchar(30) NOT NULL,
    "PERNombres"         varchar(200),
    "PERApellidos"       varchar(200),
    "PERNombre1"         varchar(60),
    "PERNombre2"         varchar(60),
    "PERApellido1"       varchar(60),
    "PERApellido2"       varchar(60),
    "PEREstadoCivil"     varchar(20),
    "PERFechaNacimiento" date,
    "PERSexo"            varchar(10),
    "PERNacionalidad"    varchar(50),
    "PERLugarNacimiento" varchar(60),
    "PEREmailConyige"    varchar(150),
    "PERNdocCYG"         varchar(30),
    "PERNTdocCYG"        varchar(5),
    "PERTVivienda"       varchar(20),
    "PERDocCiudad"       varchar(30),
    "PEREstrato"         varchar(10),
    "PERCodigoLector"    varchar(200),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "PJGeneral" (
    "IdKatios"          varchar(20) NOT NULL,
    "TDoc"              varchar(5)  NOT NULL,
    "NDoc"              varchar(30) NOT NULL,
    "TipoEntidad"       varchar(50),
    "ActividaEconomica" varchar(100),
    "TdocRL"            varchar(5),
    "NdocRL"            varchar(30),
    "InfTributaria"     varchar(200),
    "CodigoEscalafon"   integer DEFAULT 0,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "POcupacion" (
    "IdKatios"       varchar(20) NOT NULL,
    "TDoc"           varchar(5)  NOT NULL,
    "NDoc"           varchar(30) NOT NULL,
    "NivelEducacion" varchar(50),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "PFinancieros" (
    "IdKatios"     varchar(20) NOT NULL,
    "TDoc"         varchar(5)  NOT NULL,
    "NDoc"         varchar(30) NOT NULL,
    "Ingresos"     numeric(18,2) DEFAULT 0,
    "Egresos"      numeric(18,2) DEFAULT 0,
    "Activos"      numeric(18,2) DEFAULT 0,
    "Pasivos"      numeric(18,2) DEFAULT 0,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "PContacto" (
    "IdKatios"      varchar(20) NOT NULL,
    "TDoc"          varchar(5)  NOT NULL,
    "NDoc"          varchar(30) NOT NULL,
    "IdContacto"    integer     NOT NULL,
    "Tipo"          varchar(20),
    "Nombre"        varchar(200),
    "Pais"          varchar(10),
    "CodArea"       varchar(10),
    "Valor"         varchar(200),
    "Valor2"        varchar(200),
    "Principal"     integer DEFAULT 0,
    "FechaCreacion" date,
    "FechaAct"      date,
    "Usuario"       varchar(60),
    "Verificacion"  varchar(5) DEFAULT '0',
    "IdKey"         varchar(60),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "IdContacto")
);

CREATE TABLE IF NOT EXISTS "PDirecciones" (
    "IdKatios"     varchar(20) NOT NULL,
    "TDoc"         varchar(5)  NOT NULL,
    "NDoc"         varchar(30) NOT NULL,
    "PCNoContrato" integer     NOT NULL,
    "TDireccion"   varchar(20),
    "Linea1"       varchar(200),
    "Linea2"       varchar(200),
    "CodPais"      varchar(10),
    "CodDane"      varchar(20),
    "Telefono"     varchar(30),
    "CodEstado"    varchar(20),
    "CodCiudad"    varchar(20),
    "Barrio"       varchar(100),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "PCNoContrato")
);

CREATE TABLE IF NOT EXISTS "PCuentas" (
    "IdKatios"         varchar(20) NOT NULL,
    "TDoc"             varchar(5)  NOT NULL,
    "NDoc"             varchar(30) NOT NULL,
    "PCIdCuenta"       varchar(30) NOT NULL,
    "PCIdBanco"        varchar(20),
    "PCNombreBanco"    varchar(100),
    "PCTipoCuenta"     integer,
    "PCNoCuenta"       varchar(40),
    "PCDescTipoCuenta" varchar(50),
    "TDocC"            varchar(5),
    "NDocC"            varchar(30),
    "Alias"            varchar(100),
    "Referencia"       varchar(100),
    "TipoPago"         varchar(20),
    "PRINCIPAL"        boolean DEFAULT false,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "PCIdCuenta")
);

CREATE TABLE IF NOT EXISTS "Referencias" (
    "IdKatios"              varchar(20) NOT NULL,
    "TDoc"                  varchar(5)  NOT NULL,
    "NDoc"                  varchar(30) NOT NULL,
    "IdReferencia"          varchar(30) NOT NULL,
    "CelularReferencia"     varchar(30),
    "IdRefValidado"         varchar(5),
    "IdKey"                 varchar(60),
    "FechaSolicitud"        varchar(30),
    "Nombre"                varchar(200),
    "Obsv1"                 varchar(500),
    "Obsv2"                 varchar(500),
    "Telefono"              varchar(30),
    "Direccion"             varchar(200),
    "Parentezco"            integer,
    "TiempoConocer"         integer,
    "Actividad"             integer,
    "Email"                 varchar(150),
    "TipoReferencia"        integer,
    "Ciudad"                varchar(60),
    "HorarioReferenciacion" varchar(60),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "IdReferencia")
);

-- Offices (oficinas) of the company, where sales agents and system users work.
CREATE TABLE IF NOT EXISTS "Oficinas" (
    "IdKatios"      varchar(20) NOT NULL,
    "OFCodigo"      integer     NOT NULL,
    "OFNombre"      varchar(100),
    "OFDireccion"   varchar(200),
    "OFTelefono"    varchar(30),
    "OFUbicacion"   varchar(30),
    "OFTDocGerente" varchar(5),
    "OFNDocGerente" varchar(30),
    "OFEstado"      varchar(5) DEFAULT '1',
    "Nivel1"        varchar(30),
    "Nivel2"        varchar(30),
    "Nivel3"        varchar(30),
    "Productos"     text,
    PRIMARY KEY ("IdKatios", "OFCodigo")
);

CREATE TABLE IF NOT EXISTS "Comerciales" (
    "IdKatios"   varchar(20) NOT NULL,
    "TDoc"       varchar(5)  NOT NULL,
    "NDoc"       varchar(30) NOT NULL,
    "codOficina" integer,
    "Estado"     boolean DEFAULT true,
    "Cargo"      integer,
    "PComision"  numeric(9,4) DEFAULT 0,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

CREATE TABLE IF NOT EXISTS "OficinasXComercial" (
    "IdKatios"  varchar(20) NOT NULL,
    "TDoc"      varchar(5)  NOT NULL,
    "NDoc"      varchar(30) NOT NULL,
    "OFCodigo"  integer     NOT NULL,
    "Principal" boolean DEFAULT false,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "OFCodigo")
);

CREATE TABLE IF NOT EXISTS "OficinasXUsuario" (
    "IdKatios"  varchar(20) NOT NULL,
    "TDoc"      varchar(5)  NOT NULL,
    "NDoc"      varchar(30) NOT NULL,
    "OFCodigo"  integer     NOT NULL,
    "Principal" boolean DEFAULT false,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "OFCodigo")
);

-- Person types: the definitions (PerTipoDef with their extra attributes PerTipoDefAdicional) and
-- the types each person holds (PerXTipo with their values PerXTipoAdicionales).
CREATE TABLE IF NOT EXISTS "PerTipoDef" (
    "IdKatios"    varchar(20) NOT NULL,
    "Id"          varchar(20) NOT NULL,
    "Descripcion" varchar(100),
    PRIMARY KEY ("IdKatios", "Id")
);

CREATE TABLE IF NOT EXISTS "PerTipoDefAdicional" (
    "IdKatios"    varchar(20) NOT NULL,
    "Id"          varchar(20) NOT NULL,
    "IdDetalle"   varchar(20) NOT NULL,
    "Descripcion" varchar(100),
    PRIMARY KEY ("IdKatios", "Id", "IdDetalle")
);

CREATE TABLE IF NOT EXISTS "PerXTipo" (
    "IdKatios"         varchar(20) NOT NULL,
    "TDoc"             varchar(5)  NOT NULL,
    "NDoc"             varchar(30) NOT NULL,
    "Id"               varchar(20) NOT NULL,
    "NdocOwner"        varchar(30),
    "TdocOwner"        varchar(5),
    "IDUbicacionOwner" varchar(30),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "Id")
);

CREATE TABLE IF NOT EXISTS "PerXTipoAdicionales" (
    "IdKatios"  varchar(20) NOT NULL,
    "TDoc"      varchar(5)  NOT NULL,
    "NDoc"      varchar(30) NOT NULL,
    "Id"        varchar(20) NOT NULL,
    "IdDetalle" varchar(20) NOT NULL,
    "Valor"     varchar(500),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "Id", "IdDetalle")
);

-- A date kept as text (PERFechaExpedicion), as the xs:dateTime that the entities' XmlSerializer
-- reads; NULL (so no attribute) when it is not a date.
CREATE OR REPLACE FUNCTION "PER_FechaXml"(s text) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
    RETURN to_char(s::timestamp, 'YYYY-MM-DD"T"HH24:MI:SS');
EXCEPTION WHEN others THEN RETURN NULL;
END $$;

-- SP_AUPNGeneral (callers: Personas auPNGeneralTrx, RenveRex FRNKatios): the natural person's
-- details, inserted or updated.
CREATE OR REPLACE PROCEDURE "SP_AUPNGeneral"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar,
    "PERNombres" varchar DEFAULT NULL, "PERApellidos" varchar DEFAULT NULL, "PEREstadoCivil" varchar DEFAULT NULL,
    "PERFechaNacimiento" date DEFAULT NULL, "PERSexo" varchar DEFAULT NULL, "PERNacionalidad" varchar DEFAULT NULL,
    "PERLugarNacimiento" varchar DEFAULT NULL, "PEREmailConyige" varchar DEFAULT NULL, "PERNdocCYG" varchar DEFAULT NULL,
    "PERTVivienda" varchar DEFAULT NULL, "PERNTdocCYG" varchar DEFAULT NULL, "PERDocCiudad" varchar DEFAULT NULL,
    "PEREstrato" varchar DEFAULT NULL, "PERNombre1" varchar DEFAULT NULL, "PERNombre2" varchar DEFAULT NULL,
    "PERApellido1" varchar DEFAULT NULL, "PERApellido2" varchar DEFAULT NULL, "PERCodigoLector" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "PNGeneral" AS g ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos", "PEREstadoCivil",
        "PERFechaNacimiento", "PERSexo", "PERNacionalidad", "PERLugarNacimiento", "PEREmailConyige", "PERNdocCYG",
        "PERTVivienda", "PERNTdocCYG", "PERDocCiudad", "PEREstrato", "PERNombre1", "PERNombre2", "PERApellido1",
        "PERApellido2", "PERCodigoLector")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "PERNombres", "PERApellidos", "PEREstadoCivil", "PERFechaNacimiento",
        "PERSexo", "PERNacionalidad", "PERLugarNacimiento", "PEREmailConyige", "PERNdocCYG", "PERTVivienda",
        "PERNTdocCYG", "PERDocCiudad", "PEREstrato", "PERNombre1", "PERNombre2", "PERApellido1", "PERApellido2",
        "PERCodigoLector")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET
        "PERNombres" = EXCLUDED."PERNombres", "PERApellidos" = EXCLUDED."PERApellidos",
        "PEREstadoCivil" = EXCLUDED."PEREstadoCivil", "PERFechaNacimiento" = EXCLUDED."PERFechaNacimiento",
        "PERSexo" = EXCLUDED."PERSexo", "PERNacionalidad" = EXCLUDED."PERNacionalidad",
        "PERLugarNacimiento" = EXCLUDED."PERLugarNacimiento", "PEREmailConyige" = EXCLUDED."PEREmailConyige",
        "PERNdocCYG" = EXCLUDED."PERNdocCYG", "PERTVivienda" = EXCLUDED."PERTVivienda",
        "PERNTdocCYG" = EXCLUDED."PERNTdocCYG", "PERDocCiudad" = EXCLUDED."PERDocCiudad",
        "PEREstrato" = EXCLUDED."PEREstrato", "PERNombre1" = EXCLUDED."PERNombre1", "PERNombre2" = EXCLUDED."PERNombre2",
        "PERApellido1" = EXCLUDED."PERApellido1", "PERApellido2" = EXCLUDED."PERApellido2",
        "PERCodigoLector" = EXCLUDED."PERCodigoLector";
END $$;

-- SP_AUPJGeneral (callers: Personas auPJGeneralTrx, RenveRex FRNKatios): the legal person's details;
-- a call with the key alone keeps (or creates) the row.
CREATE OR REPLACE PROCEDURE "SP_AUPJGeneral"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar,
    "TipoEntidad" varchar DEFAULT NULL, "ActividadEconomica" varchar DEFAULT NULL, "TDocRL" varchar DEFAULT NULL,
    "NDocRL" varchar DEFAULT NULL, "InfTributaria" varchar DEFAULT NULL, "CodigoEscalafon" numeric DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    INSERT INTO "PJGeneral" ("IdKatios", "TDoc", "NDoc", "TipoEntidad", "ActividaEconomica", "TdocRL", "NdocRL",
        "InfTributaria", "CodigoEscalafon")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "TipoEntidad", "ActividadEconomica", "TDocRL", "NDocRL", "InfTributaria",
        coalesce("CodigoEscalafon", 0))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET
        "TipoEntidad" = coalesce(EXCLUDED."TipoEntidad", "PJGeneral"."TipoEntidad"),
        "ActividaEconomica" = coalesce(EXCLUDED."ActividaEconomica", "PJGeneral"."ActividaEconomica"),
        "TdocRL" = coalesce(EXCLUDED."TdocRL", "PJGeneral"."TdocRL"),
        "NdocRL" = coalesce(EXCLUDED."NdocRL", "PJGeneral"."NdocRL"),
        "InfTributaria" = coalesce(EXCLUDED."InfTributaria", "PJGeneral"."InfTributaria"),
        "CodigoEscalafon" = coalesce("CodigoEscalafon", "PJGeneral"."CodigoEscalafon");
END $$;

-- SP_AUPCuentas (callers: Personas addCuenta, RenveRex FRNKatios): a person's bank account,
-- inserted or updated by PCIdCuenta; an empty PCIdCuenta takes the next number of the person.
CREATE OR REPLACE PROCEDURE "SP_AUPCuentas"("idKatios" varchar, "TDoc" varchar, "NDoc" varchar,
    "PCIdCuenta" varchar, "PCIdBanco" varchar DEFAULT NULL, "PCNombreBanco" varchar DEFAULT NULL,
    "PCTipoCuenta" integer DEFAULT NULL, "PCNoCuenta" varchar DEFAULT NULL, "PCDescTipoCuenta" varchar DEFAULT NULL,
    "TDocC" varchar DEFAULT NULL, "NDocC" varchar DEFAULT NULL, "Alias" varchar DEFAULT NULL,
    "Referencia" varchar DEFAULT NULL, "PRINCIPAL" boolean DEFAULT false, "TipoPago" xml DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE sId varchar := nullif(trim(coalesce("PCIdCuenta", '')), '');
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "idKatios" AND p."TDoc" = "TDoc" AND p."NDoc" = "NDoc") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDoc", "NDoc";
    END IF;
    IF sId IS NULL OR sId = '0' THEN
        SELECT (coalesce(max(CASE WHEN c."PCIdCuenta" ~ '^\d+$' THEN c."PCIdCuenta"::int END), 0) + 1)::varchar INTO sId
        FROM "PCuentas" c WHERE c."IdKatios" = "idKatios" AND c."TDoc" = "TDoc" AND c."NDoc" = "NDoc";
    END IF;
    IF coalesce("PRINCIPAL", false) THEN
        UPDATE "PCuentas" c SET "PRINCIPAL" = false WHERE c."IdKatios" = "idKatios" AND c."TDoc" = "TDoc" AND c."NDoc" = "NDoc";
    END IF;
    INSERT INTO "PCuentas" AS c ("IdKatios", "TDoc", "NDoc", "PCIdCuenta", "PCIdBanco", "PCNombreBanco", "PCTipoCuenta",
        "PCNoCuenta", "PCDescTipoCuenta", "TDocC", "NDocC", "Alias", "Referencia", "TipoPago", "PRINCIPAL")
    VALUES ("idKatios", "TDoc", "NDoc", sId, "PCIdBanco", "PCNombreBanco", "PCTipoCuenta", "PCNoCuenta",
        "PCDescTipoCuenta", "TDocC", "NDocC", "Alias", "Referencia", "TipoPago"::text, coalesce("PRINCIPAL", false))
    ON CONFLICT ON CONSTRAINT "PCuentas_pkey" DO UPDATE SET
        "PCIdBanco" = EXCLUDED."PCIdBanco", "PCNombreBanco" = EXCLUDED."PCNombreBanco",
        "PCTipoCuenta" = EXCLUDED."PCTipoCuenta", "PCNoCuenta" = EXCLUDED."PCNoCuenta",
        "PCDescTipoCuenta" = EXCLUDED."PCDescTipoCuenta", "TDocC" = EXCLUDED."TDocC", "NDocC" = EXCLUDED."NDocC",
        "Alias" = EXCLUDED."Alias", "Referencia" = EXCLUDED."Referencia", "TipoPago" = EXCLUDED."TipoPago",
        "PRINCIPAL" = EXCLUDED."PRINCIPAL";
END $$;

-- SP_GETPersona (callers: Personas get_PersonaxIDGeneralN/J, RenveRex NPersona, Documentos RNFiles):
-- the person as the entities' XmlSerializer reads it, PNGENERAL for a natural person and PJGENERAL
-- for a legal one (TIPOPERSONA, else the person's own type), with its contacts; NULL when none.
CREATE OR REPLACE FUNCTION "SP_GETPersona"("ISTDOC" varchar, "ISNDOC" varchar, "IDKatios" varchar,
    "TIPOPERSONA" varchar DEFAULT NULL, "Detalle" boolean DEFAULT false) RETURNS xml
LANGUAGE sql AS $$
SELECT CASE WHEN coalesce(nullif("TIPOPERSONA", ''), p."TipoPersona") = 'JURIDICA' THEN
    xmlelement(name "PJGENERAL", xmlattributes(p."IdKatios" AS "IdKatios", p."IdKatios" AS "IdLorrinix",
        p."TDoc" AS "TipoDoc", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", p."Nombres" AS "Nombres", p."Nombres" AS "RazonSocial",
        p."Email" AS "Email", p."Celular" AS "Celular", p."Estado" AS "Estado", p."NOMBRECORTO" AS "NOMBRECORTO",
        p."IdTercero" AS "IdTercero", p."TipoPersona" AS "TipoPersona", p."IdKey" AS "KeyMail",
        j."TipoEntidad" AS "TipoEntidad", j."ActividaEconomica" AS "ActividaEconomica", j."TdocRL" AS "TdocRL",
        j."NdocRL" AS "NdocRL", j."InfTributaria" AS "InfTributaria", coalesce(j."CodigoEscalafon", 0) AS "CodigoEscalafon"),
        (SELECT xmlagg(xmlelement(name "PContactoList", xmlattributes(c."TDoc" AS "TDoc", c."NDoc" AS "NDoc",
            c."Tipo" AS "Tipo", c."Nombre" AS "Nombre", c."Valor" AS "Valor", c."Valor2" AS "Valor2",
            c."Verificacion" AS "Verificacion", c."Principal" AS "Principal", c."IdContacto" AS "IdContacto")) ORDER BY c."IdContacto")
         FROM "PContacto" c WHERE c."IdKatios" = p."IdKatios" AND c."TDoc" = p."TDoc" AND c."NDoc" = p."NDoc"))
ELSE
    xmlelement(name "PNGENERAL", xmlattributes(p."IdKatios" AS "IdKatios", p."IdKatios" AS "IdLorrinix",
        p."TDoc" AS "TipoDoc", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", p."Nombres" AS "Nombres", p."Email" AS "Email",
        p."Celular" AS "Celular", p."Estado" AS "Estado", p."NOMBRECORTO" AS "NOMBRECORTO", p."IdTercero" AS "IdTercero",
        p."TipoPersona" AS "TipoPersona", p."IdKey" AS "KeyMail", p."PERIdUsuarioValidado" AS "PERIdUsuarioValidado",
        p."PERDocDane" AS "PERDocDane", "PER_FechaXml"(p."PERFechaExpedicion") AS "PERFechaExpedicion",
        p."PERFechaExpedicion" AS "PerFechaExp",
        g."PERNombre1" AS "Nombre1", g."PERNombre2" AS "Nombre2", g."PERApellido1" AS "Apellido1",
        g."PERApellido2" AS "Apellido2", g."PERNombres" AS "PERNombres", g."PERApellidos" AS "PERApellidos",
        to_char(g."PERFechaNacimiento", 'YYYY-MM-DD') AS "FechaNac",
        to_char(g."PERFechaNacimiento", 'YYYY-MM-DD"T"HH24:MI:SS') AS "PERFechaNacimiento",
        g."PERSexo" AS "Sexo", g."PERSexo" AS "PERSexo", g."PERNacionalidad" AS "Nacionalidad",
        g."PERNacionalidad" AS "PERNacionalidad", g."PEREstadoCivil" AS "EstadoCivil", g."PEREstadoCivil" AS "PEREstadoCivil",
        g."PERLugarNacimiento" AS "LugarNacimiento", g."PERLugarNacimiento" AS "PERLugarNacimiento",
        g."PEREmailConyige" AS "EmailConyige", g."PEREmailConyige" AS "PEREmailConyige",
        g."PERNdocCYG" AS "DocumentoConyuge", g."PERNdocCYG" AS "PERNdocCYG",
        g."PERNTdocCYG" AS "TipoDocumentoConyuge", g."PERNTdocCYG" AS "PERNTdocCYG",
        g."PERTVivienda" AS "TipoVivienda", g."PERTVivienda" AS "PERTVivienda", g."PERDocCiudad" AS "PERDocCiudad",
        g."PEREstrato" AS "PEREstrato", coalesce(g."PERCodigoLector", p."PERCodigoLector") AS "PERCodigoLector"),
        (SELECT xmlagg(xmlelement(name "PContactoList", xmlattributes(c."TDoc" AS "TDoc", c."NDoc" AS "NDoc",
            c."Tipo" AS "Tipo", c."Nombre" AS "Nombre", c."Valor" AS "Valor", c."Valor2" AS "Valor2",
            c."Verificacion" AS "Verificacion", c."Principal" AS "Principal", c."IdContacto" AS "IdContacto")) ORDER BY c."IdContacto")
         FROM "PContacto" c WHERE c."IdKatios" = p."IdKatios" AND c."TDoc" = p."TDoc" AND c."NDoc" = p."NDoc"),
        CASE WHEN o."NivelEducacion" IS NOT NULL THEN xmlelement(name "NivelEducacion", o."NivelEducacion") END)
END
FROM "Personas" p
LEFT JOIN "PNGeneral" g ON g."IdKatios" = p."IdKatios" AND g."TDoc" = p."TDoc" AND g."NDoc" = p."NDoc"
LEFT JOIN "PJGeneral" j ON j."IdKatios" = p."IdKatios" AND j."TDoc" = p."TDoc" AND j."NDoc" = p."NDoc"
LEFT JOIN "POcupacion" o ON o."IdKatios" = p."IdKatios" AND o."TDoc" = p."TDoc" AND o."NDoc" = p."NDoc"
WHERE p."IdKatios" = "IDKatios" AND p."TDoc" = "ISTDOC" AND p."NDoc" = "ISNDOC"
$$;

