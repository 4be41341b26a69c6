-- M3, the retail and point-of-sale engine: the store (locations, hubs, price lists, products,
-- packs, payment and shipping forms), its stock, loyalty and coupons, and the M3 processes.
-- Tables, then procedures, then the demo company's store. Names are declared quoted, in one case
-- for the whole database (the SQL Server stand-in maps every name without case to its declared
-- form). IdLorrinix is IdKatios under its other name: tables that the code reads by both carry
-- both columns, kept equal by the trigger of db/005_WE8Persistencia.sql.

-- ============================================================ tables: the catalogue
CREATE TABLE IF NOT EXISTS "M3PRDGRP" (
    "IdKatios"      varchar(20)  NOT NULL,
    "SKP1"          varchar(50)  NOT NULL,
    "Tipo"          varchar(20)  NOT NULL DEFAULT '',
    "Nombre"        varchar(200),
    "MARCA"         varchar(100),
    "FICHATECNICA"  text,
    "CLASIFICACION" text,
    "RATING"        numeric(5,2) NOT NULL DEFAULT 0,
    "Estado"        boolean      NOT NULL DEFAULT true,
    PRIMARY KEY ("IdKatios", "SKP1")
);

-- M3PRDGENERAL (the items) and M3SKPlantilla are in db/002_Documentos.sql (AdminImagenesM3 reads them first).

-- A price of an item in a list; LB, LC and LD are its other price levels.
CREATE TABLE IF NOT EXISTS "M3PRDLISTA" (
    "IdKatios" varchar(20)   NOT NULL,
    "IDLISTA"  varchar(20)   NOT NULL,
    "SKU"      varchar(50)   NOT NULL,
    "Lote"     varchar(20)   NOT NULL DEFAULT '1',
    "PRECIO"   numeric(18,2) NOT NULL DEFAULT 0,
    "LB"       numeric(18,2),
    "LC"       numeric(18,2),
    "LD"       numeric(18,2),
    PRIMARY KEY ("IdKatios", "IDLISTA", "SKU", "Lote")
);

-- Presentations of a list price: from NIVELPRS units on, up to TOPE, the unit price is Valor.
CREATE TABLE IF NOT EXISTS "M3PrcPresent" (
    "IdKatios" varchar(20)   NOT NULL,
    "IDLISTA"  varchar(20)   NOT NULL,
    "SKU"      varchar(50)   NOT NULL,
    "Lote"     varchar(20)   NOT NULL DEFAULT '1',
    "NIVELPRS" varchar(20)   NOT NULL,
    "Valor"    numeric(18,2) NOT NULL,
    "TOPE"     integer,
    PRIMARY KEY ("IdKatios", "IDLISTA", "SKU", "Lote", "NIVELPRS")
);

-- Extra fields of an item (Websites inserts its rows by position: company, SKU, lot, name, value).
CREATE TABLE IF NOT EXISTS "M3PGenAdicionales" (
    "IdKatios" varchar(20)  NOT NULL,
    "SKU"      varchar(50)  NOT NULL,
    "Lote"     varchar(20)  NOT NULL DEFAULT '1',
    "Atributo" varchar(100) NOT NULL,
    "Valor"    text,
    PRIMARY KEY ("IdKatios", "SKU", "Lote", "Atributo")
);

-- Extra fields of a family (Websites inserts its rows by position, the last one NULL).
CREATE TABLE IF NOT EXISTS "M3PRDADICIONALES" (
    "IdKatios"      varchar(20)  NOT NULL,
    "SKP1"          varchar(50)  NOT NULL,
    "Atributo"      varchar(100) NOT NULL,
    "Valor"         text,
    "NIVEL1"        integer      NOT NULL DEFAULT 0,
    "NIVEL2"        integer      NOT NULL DEFAULT 0,
    "Tipo"          varchar(20),
    "FechaRegistro" timestamp    DEFAULT now(),
    PRIMARY KEY ("IdKatios", "SKP1", "Atributo", "NIVEL1", "NIVEL2")
);

-- M3CodsXPRD (the codes of an item) is in db/007_ImportarEngine.sql (ProcesaPlantilla reads it first).

-- Balances of an item at a location, one row a concept (CANTIDAD, COSTO, DISPONIBILIDAD ...).
CREATE TABLE IF NOT EXISTS "M3SaldosItemUb" (
    "IdKatios"   varchar(20) NOT NULL,
    "Ubicacion"  varchar(20) NOT NULL,
    "Item"       varchar(50) NOT NULL,
    "Lote"       varchar(20) NOT NULL DEFAULT '1',
    "Concepto"   varchar(50) NOT NULL,
    "Valor"      varchar(50) NOT NULL DEFAULT '0',
    "IdLorrinix" varchar(20),
    PRIMARY KEY ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto")
);

-- A pack: the child items a parent SKU holds.
CREATE TABLE IF NOT EXISTS "M3PRDPACKDET" (
    "IdKatios"       varchar(20)   NOT NULL,
    "SKU"            varchar(50)   NOT NULL,
    "Lote"           varchar(20)   NOT NULL DEFAULT '1',
    "SKUHIJO"        varchar(50)   NOT NULL,
    "LOTEHIJO"       varchar(20)   NOT NULL DEFAULT '1',
    "Cantidad"       integer       NOT NULL DEFAULT 1,
    "TIPOPACK"       varchar(20),
    "IDGRP"          varchar(50),
    "Orden"          integer       NOT NULL DEFAULT 0,
    "VALORADICIONAL" numeric(18,2) NOT NULL DEFAULT 0,
    PRIMARY KEY ("IdKatios", "SKU", "Lote", "SKUHIJO", "LOTEHIJO")
);

CREATE TABLE IF NOT EXISTS "M3PRDPACKREGLAS" (
    "IdKatios"       varchar(20) NOT NULL,
    "IDGRP"          varchar(50) NOT NULL,
    "JConfiguracion" text,
    PRIMARY KEY ("IdKatios", "IDGRP")
);

-- Families (and SKP2 variants, or '*' for all) that a location does not sell.
CREATE TABLE IF NOT EXISTS "M3ExcPrdXUbic" (
    "IdKatios"    varchar(20) NOT NULL,
    "IDUbicacion" varchar(20) NOT NULL,
    "SKP1"        varchar(50) NOT NULL,
    "SKP2"        varchar(50) NOT NULL DEFAULT '*',
    PRIMARY KEY ("IdKatios", "IDUbicacion", "SKP1", "SKP2")
);

-- The classification tree: PADRE groups HIJO; Tipo names the tree (ECOMMERCE ...); Atributo is the
-- family attribute (M3PRDADICIONALES) whose value places a family in it.
CREATE TABLE IF NOT EXISTS "M3CLASIFICA" (
    "IdKatios"    varchar(20)  NOT NULL,
    "PADRE"       varchar(50)  NOT NULL,
    "HIJO"        varchar(50)  NOT NULL,
    "Descripcion" varchar(200),
    "Atributo"    varchar(100),
    "Tipo"        varchar(50)  NOT NULL,
    PRIMARY KEY ("IdKatios", "Tipo", "PADRE", "HIJO")
);

-- Multimedia of a product (images, videos) kept under a path of the storage.
CREATE TABLE IF NOT EXISTS "M3Multimedia" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdProducto" varchar(50)  NOT NULL,
    "Path"       varchar(200) NOT NULL,
    "Codigo"     varchar(100) NOT NULL,
    "Orden"      integer      NOT NULL DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdProducto", "Path", "Codigo")
);

-- ============================================================ tables: the store
CREATE TABLE IF NOT EXISTS "M3Ubicaciones" (
    "IdKatios"        varchar(20)  NOT NULL,
    "IDUbicacion"     varchar(20)  NOT NULL,
    "Nombre"          varchar(200),
    "TipoUbicacion"   integer      NOT NULL DEFAULT 1,
    "TDocAdmin"       varchar(10),
    "NDocAdmin"       varchar(30),
    "JConfiguracion"  text,
    "Estado"          integer      NOT NULL DEFAULT 1,
    "DocumentoID"     varchar(50),
    "FechaTrabajo"    timestamp,
    "APLUbicExternas" boolean      NOT NULL DEFAULT false,
    "CodPostal"       varchar(10),
    "Direccion"       varchar(300),
    "APLWeb"          boolean      NOT NULL DEFAULT true,
    "XMLConfig"       text,
    "FechaUltTrxInte" timestamp,
    "IdLorrinix"      varchar(20),
    PRIMARY KEY ("IdKatios", "IDUbicacion")
);

-- Hubs (tills, counters) of a location; TdocActivo/NdocActivo is the user who has it open.
CREATE TABLE IF NOT EXISTS "M3Hubs" (
    "IdKatios"      varchar(20)   NOT NULL,
    "IDUbicacion"   varchar(20)   NOT NULL,
    "IdHub"         varchar(20)   NOT NULL,
    "APLPropios"    varchar(10),
    "Configuracion" text,
    "Tipo"          varchar(20)   NOT NULL DEFAULT 'HUB',
    "Estado"        integer       NOT NULL DEFAULT 1,
    "Base"          numeric(18,2) NOT NULL DEFAULT 0,
    "TdocActivo"    varchar(10),
    "NdocActivo"    varchar(30),
    "IdLorrinix"    varchar(20)  ,
    PRIMARY KEY ("IdKatios", "IDUbicacion", "IdHub")
);

CREATE TABLE IF NOT EXISTS "M3UbiAdicionales" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IDUbicacion" varchar(20)  NOT NULL,
    "Atributo"    varchar(100) NOT NULL,
    "Valor"       text,
    "IdLorrinix"  varchar(20),
    PRIMARY KEY ("IdKatios", "IDUbicacion", "Atributo")
);

-- Stock places of a location (a location may count another one's stock as its own).
CREATE TABLE IF NOT EXISTS "M3UbiInventario" (
    "IdKatios"        varchar(20) NOT NULL,
    "IDUbicacion"     varchar(20) NOT NULL,
    "IDUbiInventario" varchar(20) NOT NULL,
    PRIMARY KEY ("IdKatios", "IDUbicacion", "IDUbiInventario")
);

-- Price lists and the order in which they apply.
CREATE TABLE IF NOT EXISTS "M3ListaPrecios" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IDLISTA"     varchar(20)  NOT NULL,
    "Nombre"      varchar(100),
    "PRECEDENCIA" integer      NOT NULL DEFAULT 1,
    "IdPaquete"   varchar(20),  -- the package of locations that sells at the list, whose products CouchDB keeps in prds<package>_<company> (Websites' RNCouch: IDPAQUETE)
    "FLETE"       boolean      NOT NULL DEFAULT false,  -- WE8Generales RNGeneral.fleteDet (ServGenerales conFlete): the list's sales pay freight
    PRIMARY KEY ("IdKatios", "IDLISTA")
);

CREATE TABLE IF NOT EXISTS "M3FormasPago" (
    "IdKatios"      varchar(20)  NOT NULL,
    "ID"            integer      NOT NULL,
    "Nombre"        varchar(100) NOT NULL,
    "Propiedades"   text,
    "Configuracion" text,
    "ConfigFE"      text,           -- JSON {"IdPagFe", "Descripcion", "MetodoPago", "Restringido"} (FacturaEMX.getConfigFETipoPago)
    PRIMARY KEY ("IdKatios", "ID")
);

-- The payment forms a process offers in a sub-state, at every location ('*') or one.
CREATE TABLE IF NOT EXISTS "M3FPagoXProceso" (
    "IdKatios"    varchar(20) NOT NULL,
    "IdProceso"   varchar(50) NOT NULL,
    "SubEstado"   varchar(20) NOT NULL DEFAULT '*',
    "IDUbicacion" varchar(20) NOT NULL DEFAULT '*',
    "IdFormaPago" integer     NOT NULL,
    "Orden"       integer     NOT NULL DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdProceso", "SubEstado", "IDUbicacion", "IdFormaPago")
);

-- The gateway of each online payment form: its Integraciones row (Conexion, Trx), whose
-- TramaEntrada (JSON) names the INTEGRACION (MIT, MP, BBVA ...) and holds its credentials.
CREATE TABLE IF NOT EXISTS "M3FPInte" (
    "IdLorrinix" varchar(20) NOT NULL,
    "ID"         integer     NOT NULL,
    "Conexion"   varchar(30) NOT NULL,
    "TRX"        varchar(30) NOT NULL,  -- spelled as Integraciones spells it: the join names both "Trx"
    PRIMARY KEY ("IdLorrinix", "ID")
);

-- Shipping forms; a cost that is waived from MontoMinimo on, for the postal codes that match.
CREATE TABLE IF NOT EXISTS "M3FormasEnvio" (
    "IdKatios"      varchar(20)   NOT NULL,
    "IdFormaEnvio"  integer       NOT NULL,
    "Nombre"        varchar(100)  NOT NULL,
    "Costo"         numeric(18,2) NOT NULL DEFAULT 0,
    "MontoMinimo"   numeric(18,2),
    "CodPostales"   varchar(200)  NOT NULL DEFAULT '*',
    "SKUEnvio"      varchar(50),
    "Configuracion" text,
    PRIMARY KEY ("IdKatios", "IdFormaEnvio")
);

-- The company's M3 settings by key (MAILRC ...). LorrinixM3 is the same table under its other name.
CREATE TABLE IF NOT EXISTS "KatiosM3" (
    "IdKatios" varchar(20)  NOT NULL,
    "Llave"    varchar(100) NOT NULL,
    "Valor"    text,
    PRIMARY KEY ("IdKatios", "Llave")
);
CREATE OR REPLACE VIEW "LorrinixM3" AS SELECT * FROM "KatiosM3";

-- The company's general M3 settings by name: Trxs and TrxsPPal are the journal transactions of
-- each kind (JSON), read by the engine and by ServGenerales' BPM.
CREATE TABLE IF NOT EXISTS "M3GENERALES" (
    "IdLorrinix" varchar(20)  NOT NULL,
    "Nombre"     varchar(100) NOT NULL,
    "Trxs"       text,
    "TrxsPPal"   text,
    "IdKatios"   varchar(20),
    -- ConfigOffline (JSON): the process types a till records offline and the changes of state an
    -- offline ticket goes through when it reaches the server (RegistroEventoM3OffLine).
    "ConfigOffline" text,
    "Impuestos"     text,           -- the taxes an e-invoice shows at zero at worst (<IMPUESTOS>, FacturaEMX.GetImpuestosFromM3GENERALES)
    PRIMARY KEY ("IdLorrinix", "Nombre")
);

-- Configuration of the price lists a location applies (M3_GetConfigLP).
CREATE TABLE IF NOT EXISTS "M3ConfigLP" (
    "IdKatios"    varchar(20) NOT NULL,
    "IDUbicacion" varchar(20) NOT NULL DEFAULT '*',
    "IDLISTA"     varchar(20) NOT NULL,
    "Condiciones" text,
    PRIMARY KEY ("IdKatios", "IDUbicacion", "IDLISTA")
);

-- Billing data of customers by RFC (e-invoicing).
CREATE TABLE IF NOT EXISTS "M3DatosFacturacion" (
    "IdKatios"    varchar(20)  NOT NULL,
    "RFC"         varchar(20)  NOT NULL,
    "RazonSocial" varchar(300),
    "RegFiscal"   varchar(10),
    "CodPostal"   varchar(10),
    "Fecha"       timestamp    NOT NULL DEFAULT now(),
    PRIMARY KEY ("IdKatios", "RFC")
);

-- ============================================================ tables: the M3 processes
-- The processes themselves (M3Procesos), their items (M3PEncItems) and the items' values by concept
-- (M3PDetalleItems), payments (M3PEncFP) and dynamics (M3PDinamicas) are in 008_IntegracionLantelio.sql,
-- whose webhooks are their lowest-numbered reader.

-- Its deliveries (M3PEnvios), receptions (M3PRecepcion), persons (M3PerXProceso), taxes, and the
-- dynamic values of each of those activities (M3PDinamByActividad).
CREATE TABLE IF NOT EXISTS "M3PEnvios" (
    "IdKatios"     varchar(20)   NOT NULL,
    "IdM3"         varchar(50)   NOT NULL,
    "TMIdProceso"  varchar(50)   NOT NULL,
    "IdEnvio"      numeric(18,0) NOT NULL,
    "IdFormaEnvio" numeric(18,0),
    "NombreFEnvio" varchar(100),
    "Direccion"    varchar(300),
    "Pais"         varchar(50),
    "Ciudad"       varchar(100),
    "Estado"       varchar(20)   NOT NULL DEFAULT 'ACTIVO',
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "IdEnvio")
);
CREATE TABLE IF NOT EXISTS "M3PRECEPCION" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "IdRecepcion" numeric(18,0) NOT NULL,
    "IdEnc"       numeric(18,0) NOT NULL,
    "Cantidad"    numeric(18,2) NOT NULL DEFAULT 0,
    "Fecha"       timestamp,
    "Estado"      varchar(20)   NOT NULL DEFAULT 'ACTIVO',
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "IdRecepcion")
);
CREATE TABLE IF NOT EXISTS "M3PerXProceso" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IdM3"        varchar(50)  NOT NULL,
    "TMIdProceso" varchar(50)  NOT NULL,
    "TipoPersona" varchar(20)  NOT NULL,
    "Tdoc"        varchar(10),
    "Ndoc"        varchar(30),
    "Nombre"      varchar(200),
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "TipoPersona")
);
CREATE TABLE IF NOT EXISTS "M3PImpuestos" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "IdProducto"  varchar(50)   NOT NULL,
    "ID"          numeric(18,0) NOT NULL,
    "Lote"        varchar(20),
    "CodImpuesto" varchar(20)   NOT NULL,
    "Valor"       numeric(18,2) NOT NULL DEFAULT 0,
    "Porcentaje"  numeric(9,4)  NOT NULL DEFAULT 0,
    "Base"        numeric(18,2) NOT NULL DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "IdProducto", "ID", "CodImpuesto")
);
CREATE TABLE IF NOT EXISTS "M3PDinamByActividad" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "Actividad"   varchar(50)   NOT NULL,
    "IDActividad" numeric(18,0) NOT NULL,
    "IdDinamica"  varchar(50)   NOT NULL,
    "Nombre"      varchar(100),
    "Valor"       text,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "Actividad", "IDActividad", "IdDinamica")
);
CREATE TABLE IF NOT EXISTS "M3PRegistroTrx" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "ID"          numeric(18,0) NOT NULL,
    "Actividad"   varchar(50),
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "ID")
);

-- Where a process is worked (location and hub, and where it was before) and its history.
CREATE TABLE IF NOT EXISTS "M3FTrabajo" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "IdUbic"      numeric(18,0) NOT NULL DEFAULT 0,
    "IdHub"       numeric(18,0) NOT NULL DEFAULT 0,
    "IdUbicPre"   numeric(18,0) NOT NULL DEFAULT -1,
    "IdHubPre"    numeric(18,0) NOT NULL DEFAULT -1,
    "IDDiario"    varchar(30),
    "Fecha"       timestamp     NOT NULL DEFAULT now(),
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso")
);
CREATE TABLE IF NOT EXISTS "M3FTrabajoDet" (
    "Id"          bigserial     PRIMARY KEY,
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "IdUbic"      numeric(18,0),
    "IdHub"       numeric(18,0),
    "IdUbicPre"   numeric(18,0),
    "IdHubPre"    numeric(18,0),
    "IDDiario"    varchar(30),
    "Fecha"       timestamp     NOT NULL DEFAULT now()
);

-- The balance postings of a journal entry: a header an item (M3_EncItems) and its lines by
-- concept (M3_Detalle), each a debit or credit on a balance (M3SIU_: stock of the item at the
-- location; M3SXC_: an account's balance).
CREATE TABLE IF NOT EXISTS "M3_EncItems" (
    "IdKatios"     varchar(20)   NOT NULL,
    "IdDiario"     bigint        NOT NULL,    -- Diario's, as Websites' offer update by date joins them
    "IdEncabezado" numeric(18,0) NOT NULL,
    "Valor"        numeric(18,2) NOT NULL DEFAULT 0,
    "Referencia"   varchar(200),
    "IdEntidad"    varchar(50),
    "IdProceso"    varchar(50),
    "IdM3"         varchar(50),
    "IdLorrinix"   varchar(20),
    PRIMARY KEY ("IdKatios", "IdDiario", "IdEncabezado")
);
CREATE TABLE IF NOT EXISTS "M3_Detalle" (
    "IdKatios"       varchar(20)   NOT NULL,
    "IdDiario"       bigint        NOT NULL,    -- its header's (M3_EncItems)
    "IdEncabezado"   numeric(18,0) NOT NULL,
    "IdDetalle"      numeric(18,0) NOT NULL,
    "NombreConcepto" varchar(100)  NOT NULL,
    "Valor"          varchar(50),
    "Debito"         varchar(50),
    "Credito"        varchar(50),
    "Memo"           varchar(200),
    "Accion"         varchar(20),
    "Ubicacion"      varchar(20),
    "Item"           varchar(50),
    "Lote"           varchar(20),
    "IdProceso"      varchar(50),
    "IdM3"           varchar(50),
    "TMAccion"       varchar(50),
    "IdTrxSaldos"    integer,
    PRIMARY KEY ("IdKatios", "IdDiario", "IdEncabezado", "IdDetalle")
);

-- What each action posts: for the item concept Valor (@CANTIDAD), a movement (Accion + or -, ACT
-- sets) on Concepto of a balance table.
CREATE TABLE IF NOT EXISTS "M3TrxProcesamiento" (
    "IdKatios" varchar(20)  NOT NULL,
    "Id"       integer      NOT NULL,
    "TMAccion" varchar(50)  NOT NULL,
    "Concepto" varchar(100) NOT NULL,
    "Tabla"    varchar(50)  NOT NULL,
    "Accion"   varchar(20)  NOT NULL,
    "Valor"    varchar(100) NOT NULL,
    PRIMARY KEY ("IdKatios", "Id")
);

-- Loyalty and other account balances of a document (a person, a bonus, a gift card).
CREATE TABLE IF NOT EXISTS "M3SaldosXCuenta" (
    "IdKatios"   varchar(20)   NOT NULL,
    "Documento"  varchar(50)   NOT NULL,
    "TDoc"       varchar(10),
    "NDoc"       varchar(30),
    "NomCuenta"  varchar(50)   NOT NULL,
    "ValCuenta"  numeric(18,2) NOT NULL DEFAULT 0,
    "Fecha"      timestamp     NOT NULL DEFAULT now(),
    "IdLorrinix" varchar(20)  ,
    PRIMARY KEY ("IdKatios", "Documento", "NomCuenta")
);

-- Attributes of a journal entry (Diario, 009_RenveRex.sql): its location and hub, the e-invoice's
-- UUID, SERIE and FOLIO ...
CREATE TABLE IF NOT EXISTS "DiarioAdicionales" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdDiario"   varchar(30)  NOT NULL,
    "Atributo"   varchar(100) NOT NULL,
    "Valor"      text,
    "IdLorrinix" varchar(20),
    PRIMARY KEY ("IdKatios", "IdDiario", "Atributo")
);

-- The dynamic captures a process (and sub-process) asks for (M3DinXP).
CREATE TABLE IF NOT EXISTS "M3DinXProcesos" (
    "IdKatios"          varchar(20)  NOT NULL,
    "IdProceso"         varchar(50)  NOT NULL,
    "IdSubProceso"      varchar(50)  NOT NULL DEFAULT '',
    "IdDinamica"        varchar(50)  NOT NULL,
    "TipoDinam"         varchar(20),
    "Titulo"            varchar(200),
    "EstructuraDestino" varchar(50),
    "VDefault"          varchar(200),
    "Requerido"         boolean      NOT NULL DEFAULT false,
    PRIMARY KEY ("IdKatios", "IdProceso", "IdSubProceso", "IdDinamica")
);

-- The counters a location and hub keep of a kind of counter (CodCtivo) while they work offline.
CREATE TABLE IF NOT EXISTS "DetalleCtivosXFondo" (
    "IdKatios"    varchar(20) NOT NULL,
    "CodCtivo"    varchar(20) NOT NULL,
    "IdUbicacion" varchar(20) NOT NULL,
    "IdHub"       varchar(20) NOT NULL,
    "Valor"       varchar(30) NOT NULL DEFAULT '0',
    PRIMARY KEY ("IdKatios", "CodCtivo", "IdUbicacion", "IdHub")
);

-- Promotions: a header (M3ENCPROMO), its groups of conditions (M3CONDIAGRUPACION), the conditions
-- (M3CONDIPROMO) and their detail (M3DETCONDIPROMO).
CREATE TABLE IF NOT EXISTS "M3ENCPROMO" (
    "IdKatios"     varchar(20)  NOT NULL,
    "IdPromocion"  integer      NOT NULL,
    "Nombre"       varchar(200),
    "Tipo"         varchar(20),
    "Tipo2"        varchar(20),
    "Inicio"       timestamp,
    "Vigencia"     timestamp,
    "Estado"       boolean      NOT NULL DEFAULT true,
    "JAdicionales" text,
    "EsAplCupon"   boolean      NOT NULL DEFAULT false,
    PRIMARY KEY ("IdKatios", "IdPromocion")
);
CREATE TABLE IF NOT EXISTS "M3CONDIAGRUPACION" (
    "IdKatios"      varchar(20) NOT NULL,
    "IdPromocion"   integer     NOT NULL,
    "IdAgrupacion"  integer     NOT NULL,
    "IdCondiciones" text,
    "Operador"      varchar(10),
    PRIMARY KEY ("IdKatios", "IdPromocion", "IdAgrupacion")
);
CREATE TABLE IF NOT EXISTS "M3CONDIPROMO" (
    "IdKatios"     varchar(20)  NOT NULL,
    "IdPromocion"  integer      NOT NULL,
    "IdCondicion"  integer      NOT NULL,
    "Concepto"     varchar(100),
    "Valor"        varchar(200),
    "JAdicionales" text,
    PRIMARY KEY ("IdKatios", "IdPromocion", "IdCondicion")
);
CREATE TABLE IF NOT EXISTS "M3DETCONDIPROMO" (
    "IdKatios"     varchar(20)  NOT NULL,
    "IdPromocion"  integer      NOT NULL,
    "IdCondicion"  integer      NOT NULL,
    "Concepto"     varchar(100) NOT NULL,
    "Valor"        varchar(200),
    "JAdicionales" text,
    PRIMARY KEY ("IdKatios", "IdPromocion", "IdCondicion", "Concepto")
);

-- The other classifications of a process's items (RNOTClasificaciones, action CLA): one row a line.
CREATE TABLE IF NOT EXISTS "M3OtClasificaciones" (
    "IdKatios"    varchar(20)   NOT NULL,
    "IdM3"        varchar(50)   NOT NULL,
    "TMIdProceso" varchar(50)   NOT NULL,
    "ID"          integer       NOT NULL,
    "IdProducto"  varchar(50),
    "Valor"       numeric(18,2) NOT NULL DEFAULT 0,
    "Nombre"      varchar(200),
    "Cantidad"    bigint        NOT NULL DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "ID")
);

-- The picking rules (RNMotorSurtido, action SURT) that an activity's JConfiguration lists in
-- ReglasSurtido: NombreRegla TIENDA_CP or TIENDA_MAY_CANTIDAD, Parametros <PARAMETROS> with COMPLETO
-- and TIENDAS.
CREATE TABLE IF NOT EXISTS "M3ReglasSurtido" (
    "IdLorrinix"  varchar(20) NOT NULL,
    "IdRegla"     varchar(20) NOT NULL,
    "NombreRegla" varchar(50) NOT NULL,
    "Parametros"  xml,
    PRIMARY KEY ("IdLorrinix", "IdRegla")
);

-- The activities of the store and the process types under each, with the dynamic fields each
-- activity asks for.
CREATE TABLE IF NOT EXISTS "M3TActividadesProcesos" (
    "IdLorrinix"     varchar(20)  NOT NULL,
    "IdActividad"    integer      NOT NULL,
    "Actividad"      varchar(50)  NOT NULL,
    "IdProceso"      varchar(50)  NOT NULL,
    "Nombre"         varchar(100),
    "Orden"          integer      NOT NULL DEFAULT 0,
    "JConfiguracion" text,
    "CreaUsuario"    boolean      DEFAULT false,  -- ServGenerales RNBPM.crearActividadProceso (BPM design): the process creates its user
    "XMLBpmn"        text,                        -- the same: the process's BPMN drawing
    "IdDiario"       varchar(30),                 -- update_OldProceso: the journal entry of the definition's last change
    "IdKatios"       varchar(20),
    PRIMARY KEY ("IdLorrinix", "IdActividad", "IdProceso")
);
CREATE TABLE IF NOT EXISTS "M3DinByActividad" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IDActividad"   integer      NOT NULL,
    "Actividad"     varchar(50)  NOT NULL,
    "IDDinamica"    varchar(50)  NOT NULL,
    "TipoDinamica"  varchar(20),
    "Nombre"        varchar(100),
    "Configuracion" text,
    "Requerido"     boolean      NOT NULL DEFAULT false,
    "VDefault"      varchar(200),
    "IdProceso"     varchar(50)  NOT NULL DEFAULT '*',
    PRIMARY KEY ("IdKatios", "Actividad", "IDActividad", "IDDinamica", "IdProceso")
);

-- The actions each change of state of a process runs, in order (when a change has none, the
-- process matrix's own action runs), with their settings (TAccProcAdicionales); ServGenerales'
-- RNBPM reads them for the engine. An interface action (I-SHY-<webhook>) pushes the process to
-- the ERP and leaves its outcome in M3AccionPendiente (PENDIENTE until a retry succeeds).
CREATE TABLE IF NOT EXISTS "TAccionesProceso" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdAccion"     integer     NOT NULL,
    "IDProceso"    varchar(50) NOT NULL,
    "EstOrigen"    varchar(50) NOT NULL DEFAULT '',
    "SubEstadoOri" varchar(50) NOT NULL DEFAULT '',
    "EstDestino"   varchar(50) NOT NULL,
    "SubEstadoDes" varchar(50) NOT NULL,
    "Accion"       varchar(50) NOT NULL,
    PRIMARY KEY ("IdKatios", "IdAccion")
);
CREATE TABLE IF NOT EXISTS "TAccProcAdicionales" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdAccion"   integer      NOT NULL,
    "Atributo"   varchar(50)  NOT NULL,
    "Valor"      varchar(500),
    "Estructura" varchar(50),
    PRIMARY KEY ("IdKatios", "IdAccion", "Atributo")
);
CREATE TABLE IF NOT EXISTS "M3AccionPendiente" (
    "IDLorrinix"  varchar(20) NOT NULL,
    "IdM3"        varchar(40) NOT NULL,
    "TMIdProceso" varchar(50) NOT NULL,
    "Accion"      varchar(50) NOT NULL,
    "Estado"      varchar(20) NOT NULL,
    "Intentos"    integer     NOT NULL DEFAULT 1,
    "Fecha"       timestamp   NOT NULL DEFAULT localtimestamp,
    PRIMARY KEY ("IDLorrinix", "IdM3", "TMIdProceso", "Accion")
);

-- What each hub prints or mails (a report IdRep, named by its RPTemplate): Correr L prints at the
-- till, F runs at the server on the changes of state in Condiciones' EstadosServer; ConfImp is the printing setup.
CREATE TABLE IF NOT EXISTS "M3NotificacionesXHub" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IdRep"       varchar(20)  NOT NULL,
    "IDUbicacion" varchar(20)  NOT NULL,
    "IdHub"       varchar(20)  NOT NULL,
    "Correr"      varchar(5)   NOT NULL DEFAULT 'L',
    "Tipo"        integer      NOT NULL DEFAULT 1,
    "Condiciones" text         NOT NULL DEFAULT '{}',
    "Data"        text,
    "ConfImp"     text,
    "IdLorrinix"  varchar(20),  -- ServGenerales RNBPM.GetCondiciones reads the row by it
    PRIMARY KEY ("IdKatios", "IdRep", "IDUbicacion", "IdHub")
);

-- The tickets a till sent while offline, as the server replayed them: Procesada 1 when every
-- change went through, else the engine's error (M3ProcOffline); M3ProcOffline2 is the queue of
-- the second version, read before a ticket is recorded.
CREATE TABLE IF NOT EXISTS "M3ProcOffline" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdM3"       varchar(50)  NOT NULL,
    "IDProceso"  varchar(50)  NOT NULL,
    "FechaSYNC"  timestamp    NOT NULL,
    "Procesada"  integer      NOT NULL DEFAULT 0,
    "MSJError"   text,
    PRIMARY KEY ("IdKatios", "IdM3", "IDProceso")
);
CREATE TABLE IF NOT EXISTS "M3ProcOffline2" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdM3"       varchar(50)  NOT NULL,
    "IDProceso"  varchar(50)  NOT NULL,
    "FechaIni"   timestamp,
    "FechaSYNC"  timestamp,
    "FechaFin"   timestamp,
    "Procesada"  varchar(5)   NOT NULL DEFAULT '0',
    "MSJError"   text,
    "Archivo"    varchar(300),
    PRIMARY KEY ("IdKatios", "IdM3", "IDProceso")
);
-- The balance runs of a process (AddProcesosSaldos), as the offline queue keeps its tickets.
CREATE TABLE IF NOT EXISTS "M3ProcSaldos" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdM3"       varchar(50)  NOT NULL,
    "IDProceso"  varchar(50)  NOT NULL,
    "FechaIni"   timestamp,
    "FechaFin"   timestamp,
    "Procesada"  varchar(5)   NOT NULL DEFAULT '0',
    "MSJError"   text,
    PRIMARY KEY ("IdKatios", "IdM3", "IDProceso")
);

-- The notification setup of a validation key (ClaveValidacion): XmlConfig holds PROCESO with its
-- CANAL elements (ID, FIJOS/PERFILES with NOTIFICA), read by RNNotificacionAPP.
CREATE TABLE IF NOT EXISTS "M3NotificacionConfig" (
    "IdKatios"        varchar(20)  NOT NULL,
    "ClaveValidacion" varchar(50)  NOT NULL,
    "XmlConfig"       text         NOT NULL,
    PRIMARY KEY ("IdKatios", "ClaveValidacion")
);

-- One-use authorisation codes of an account (their hash), from when they were issued.
CREATE TABLE IF NOT EXISTS "M3CuentasAutorizacion" (
    "IdKatios"    varchar(20)  NOT NULL,
    "Documento"   varchar(50)  NOT NULL,
    "NomCuenta"   varchar(50)  NOT NULL,
    "FechaInicio" timestamp    NOT NULL,
    "Valor"       varchar(200) NOT NULL,
    PRIMARY KEY ("IdKatios", "Documento", "NomCuenta")
);

-- Coupon campaigns (the promotion that redeems them) and the coupons a sale generated for them.
CREATE TABLE IF NOT EXISTS "M3EncCupon" (
    "IdKatios"         varchar(20)  NOT NULL,
    "IdCupon"          integer      NOT NULL,
    "Descripcion"      varchar(200),
    "IdPromoRedencion" integer,
    "AplMultiples"     boolean      NOT NULL DEFAULT false,
    "IdReporte"        varchar(50),
    PRIMARY KEY ("IdKatios", "IdCupon")
);
CREATE TABLE IF NOT EXISTS "M3DetCupon" (
    "IdKatios"            varchar(20)  NOT NULL,
    "IdDetCupon"          varchar(20)  NOT NULL,
    "IdCupon"             integer      NOT NULL,
    "Redimido"            boolean      NOT NULL DEFAULT false,
    "IdM3Generacion"      varchar(50),
    "IdProcesoGeneracion" varchar(50),
    "Estado"              integer      NOT NULL DEFAULT 1,
    "FechaGeneracion"     timestamp    NOT NULL DEFAULT localtimestamp,
    "FechaRedencion"      timestamp,
    PRIMARY KEY ("IdKatios", "IdDetCupon")
);

-- ============================================================ procedures: the catalogue
-- The product documents the routes read (the elements and attributes of M3PrdGrp's model):
-- M3GRP (a family) holds M3PGL (its items), and each item its default list price (M3PrdLista),
-- every list price (M3ListaPrecio), extra fields, codes, the balances at the location (Saldos)
-- and its pack lines (M3PACK, which the code fills with the child product). A location of '-1'
-- means all of them; DISPONIBLE is the item's CANTIDAD there. A list price carries its list's
-- package (IDPAQUETE, '' for none): Websites' RNCouch.actualizarProductos keeps the package's.
CREATE OR REPLACE FUNCTION "M3XmlLista"(pk varchar, psku varchar, plote varchar, plista varchar, ptag text)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(CASE ptag WHEN 'M3PrdLista' THEN
               xmlelement(name "M3PrdLista", xmlattributes(l."IDLISTA" AS "IDLISTA", coalesce(lp."IdPaquete", '') AS "IDPAQUETE", l."SKU" AS "SKU", l."Lote" AS "LOTE", l."PRECIO" AS "PRECIO"),
                   (SELECT xmlagg(xmlelement(name "M3Presentaciones", xmlattributes(p."NIVELPRS" AS "NIVELPRS", p."Valor" AS "VALOR", p."TOPE" AS "TOPE")) ORDER BY p."NIVELPRS")
                      FROM "M3PrcPresent" p WHERE p."IdKatios" = l."IdKatios" AND p."IDLISTA" = l."IDLISTA" AND p."SKU" = l."SKU" AND p."Lote" = l."Lote"))
           ELSE
               xmlelement(name "M3ListaPrecio", xmlattributes(l."IDLISTA" AS "IDLISTA", coalesce(lp."IdPaquete", '') AS "IDPAQUETE", l."SKU" AS "SKU", l."Lote" AS "LOTE", l."PRECIO" AS "PRECIO"),
                   (SELECT xmlagg(xmlelement(name "M3Presentaciones", xmlattributes(p."NIVELPRS" AS "NIVELPRS", p."Valor" AS "VALOR", p."TOPE" AS "TOPE")) ORDER BY p."NIVELPRS")
                      FROM "M3PrcPresent" p WHERE p."IdKatios" = l."IdKatios" AND p."IDLISTA" = l."IDLISTA" AND p."SKU" = l."SKU" AND p."Lote" = l."Lote"))
           END ORDER BY lp."PRECEDENCIA", l."IDLISTA")
      FROM "M3PRDLISTA" l
      LEFT JOIN "M3ListaPrecios" lp ON lp."IdKatios" = l."IdKatios" AND lp."IDLISTA" = l."IDLISTA"
     WHERE l."IdKatios" = pk AND l."SKU" = psku AND l."Lote" = plote
       AND (ptag <> 'M3PrdLista' OR l."IDLISTA" = coalesce(nullif(nullif(plista, ''), '-1'),
            (SELECT l2."IDLISTA" FROM "M3PRDLISTA" l2 LEFT JOIN "M3ListaPrecios" lp2 ON lp2."IdKatios" = l2."IdKatios" AND lp2."IDLISTA" = l2."IDLISTA"
              WHERE l2."IdKatios" = pk AND l2."SKU" = psku AND l2."Lote" = plote ORDER BY lp2."PRECEDENCIA", l2."IDLISTA" LIMIT 1)))
$$;

CREATE OR REPLACE FUNCTION "M3XmlPGL"(pk varchar, psku varchar, plote varchar, pubic varchar, plista varchar DEFAULT NULL)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3PGL", xmlattributes(g."SKU" AS "SKU", g."Lote" AS "LOTE", g."NOMBRE1" AS "NOMBRE1", g."NOMBRELARGO" AS "NOMBRELARGO",
               g."Tipo" AS "TIPO", g."ACT1CTBL" AS "ACT1CTBL", g."ACT2CTBL" AS "ACT2CTBL", g."CTBLDPRD" AS "CTBLDPRD", g."CTBLDIMPPRD" AS "CTBLDIMPPRD",
               g."SKP1" AS "SKP1", coalesce(g."SKP2", '') AS "SKP2", coalesce(g."SKP3", '') AS "SKP3", g."SKP4" AS "SKP4", g."SKP5" AS "SKP5",
               (SELECT coalesce(sum(s."Valor"::numeric), 0) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = pk AND s."Item" = g."SKU" AND s."Lote" = g."Lote"
                   AND s."Concepto" = 'CANTIDAD' AND (coalesce(pubic, '-1') IN ('-1', '') OR s."Ubicacion" = pubic)) AS "DISPONIBLE"),
           "M3XmlLista"(pk, g."SKU", g."Lote", plista, 'M3PrdLista'),
           "M3XmlLista"(pk, g."SKU", g."Lote", plista, 'M3ListaPrecio'),
           (SELECT xmlagg(xmlelement(name "M3PGenAdicionales", xmlattributes(a."SKU" AS "SKU", a."Lote" AS "LOTE", a."Atributo" AS "ATRIBUTO", a."Valor" AS "VALOR")) ORDER BY a."Atributo")
              FROM "M3PGenAdicionales" a WHERE a."IdKatios" = pk AND a."SKU" = g."SKU" AND a."Lote" = g."Lote"),
           (SELECT xmlagg(xmlelement(name "M3CodsXPRD", xmlattributes(c."IdCodigo" AS "IdCodigo", c."SKU" AS "SKU", c."Lote" AS "LOTE", c."Valor" AS "Valor", c."Cantidad" AS "Cantidad")) ORDER BY c."IdCodigo")
              FROM "M3CodsXPRD" c WHERE c."IdKatios" = pk AND c."SKU" = g."SKU" AND c."Lote" = g."Lote"),
           (SELECT xmlagg(xmlelement(name "Saldos", xmlattributes(s."Ubicacion" AS "Ubicacion", s."Item" AS "Item", s."Lote" AS "Lote", s."Concepto" AS "Concepto", s."Valor" AS "Valor")) ORDER BY s."Ubicacion", s."Concepto")
              FROM "M3SaldosItemUb" s WHERE s."IdKatios" = pk AND s."Item" = g."SKU" AND s."Lote" = g."Lote" AND (coalesce(pubic, '-1') IN ('-1', '') OR s."Ubicacion" = pubic)),
           (SELECT xmlagg(xmlelement(name "M3PACK", xmlattributes(d."Lote" AS "LOTE", d."SKUHIJO" AS "SKUHIJO", d."LOTEHIJO" AS "LOTEHIJO", d."Cantidad" AS "CANTIDAD",
                      d."TIPOPACK" AS "TIPOPACK", d."IDGRP" AS "IDGRP", d."Orden" AS "ORDEN")) ORDER BY d."Orden", d."SKUHIJO")
              FROM "M3PRDPACKDET" d WHERE d."IdKatios" = pk AND d."SKU" = g."SKU" AND d."Lote" = g."Lote"),
           (SELECT xmlagg(xmlelement(name "M3PackReglas", xmlattributes(r."IDGRP" AS "IDGRP", r."JConfiguracion" AS "JCONFIGURACION")))
              FROM "M3PRDPACKREGLAS" r WHERE r."IdKatios" = pk AND r."IDGRP" IN (SELECT d."IDGRP" FROM "M3PRDPACKDET" d WHERE d."IdKatios" = pk AND d."SKU" = g."SKU")))
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = pk AND g."SKU" = psku AND g."Lote" = plote
$$;

-- One family with the items that psku names (all when NULL), leaving out those that the location
-- excludes when paplexc.
CREATE OR REPLACE FUNCTION "M3XmlGrp"(pk varchar, pskp1 varchar, psku varchar, pubic varchar, plista varchar DEFAULT NULL, paplexc boolean DEFAULT false)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3GRP", xmlattributes(p."SKP1" AS "SKP1", p."Tipo" AS "TIPO", p."Nombre" AS "NOMBRE", p."MARCA" AS "MARCA",
               p."FICHATECNICA" AS "FICHATECNICA", p."CLASIFICACION" AS "CLASIFICACION", p."RATING" AS "RATING", p."Estado" AS "ESTADO"),
           (SELECT xmlagg("M3XmlPGL"(pk, g."SKU", g."Lote", pubic, plista) ORDER BY g."SKU", g."Lote")
              FROM "M3PRDGENERAL" g WHERE g."IdKatios" = pk AND g."SKP1" = p."SKP1" AND (psku IS NULL OR g."SKU" = psku)
               AND NOT (coalesce(paplexc, false) AND EXISTS (SELECT 1 FROM "M3ExcPrdXUbic" e WHERE e."IdKatios" = pk AND e."IDUbicacion" = pubic
                        AND e."SKP1" = g."SKP1" AND e."SKP2" IN ('*', coalesce(g."SKP2", ''))))),
           (SELECT xmlagg(xmlelement(name "M3PrdAdicionales", xmlattributes(a."SKP1" AS "SKP1", a."Atributo" AS "ATRIBUTO", a."Valor" AS "VALOR", a."NIVEL1" AS "NIVEL1", a."NIVEL2" AS "NIVEL2")) ORDER BY a."Atributo")
              FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = pk AND a."SKP1" = p."SKP1"))::text
      FROM "M3PRDGRP" p WHERE p."IdKatios" = pk AND p."SKP1" = pskp1
$$;

-- addProducto's steps, each inside the caller's transaction: insert or update one row.
CREATE OR REPLACE FUNCTION "M3_AUM3PRDGRP"("IDKATIOS" varchar, "SKP1" varchar, "TIPO" varchar, "RATING" numeric DEFAULT 0, "FICHATECNICA" varchar DEFAULT NULL,
    "MARCA" varchar DEFAULT NULL, "CLASIFICACION" text DEFAULT NULL, "NOMBRE" varchar DEFAULT NULL, "ESTADO" boolean DEFAULT true)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF coalesce("SKP1", '') = '' THEN RAISE EXCEPTION 'El SKP1 es obligatorio'; END IF;
    INSERT INTO "M3PRDGRP" VALUES ("IDKATIOS", "SKP1", coalesce("TIPO", ''), "NOMBRE", "MARCA", "FICHATECNICA", "CLASIFICACION", coalesce("RATING", 0), coalesce("ESTADO", true))
    ON CONFLICT ("IdKatios", "SKP1") DO UPDATE SET "Tipo" = EXCLUDED."Tipo", "Nombre" = EXCLUDED."Nombre", "MARCA" = EXCLUDED."MARCA",
        "FICHATECNICA" = EXCLUDED."FICHATECNICA", "CLASIFICACION" = EXCLUDED."CLASIFICACION", "RATING" = EXCLUDED."RATING", "Estado" = EXCLUDED."Estado";
END $$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRDGENERAL"("IDKATIOS" varchar, "SKU" varchar, "LOTE" varchar, "NOMBRE1" varchar, "ACT1CTBL" varchar, "ACT2CTBL" varchar,
    "CTBLDPRD" varchar, "CTBLDIMPPRD" varchar, "SKP1" varchar, "SKP2" varchar, "SKP3" varchar, "SKP4" varchar, "SKP5" varchar, "TIPO" varchar, "NOMBRELARGO" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF coalesce("SKU", '') = '' THEN RAISE EXCEPTION 'El SKU es obligatorio'; END IF;
    IF NOT EXISTS (SELECT 1 FROM "M3PRDGRP" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKP1" = "M3_AUM3PRDGENERAL"."SKP1") THEN
        RAISE EXCEPTION 'La familia % no existe', "SKP1";
    END IF;
    INSERT INTO "M3PRDGENERAL" VALUES ("IDKATIOS", "SKU", coalesce(nullif("LOTE", ''), '1'), "NOMBRE1", "ACT1CTBL", "ACT2CTBL", "CTBLDPRD", nullif("CTBLDIMPPRD", ''),
        "SKP1", "SKP2", "SKP3", "SKP4", "SKP5", "TIPO", nullif("NOMBRELARGO", 'null'))
    ON CONFLICT ("IdKatios", "SKU", "Lote") DO UPDATE SET "NOMBRE1" = EXCLUDED."NOMBRE1", "ACT1CTBL" = EXCLUDED."ACT1CTBL", "ACT2CTBL" = EXCLUDED."ACT2CTBL",
        "CTBLDPRD" = EXCLUDED."CTBLDPRD", "CTBLDIMPPRD" = EXCLUDED."CTBLDIMPPRD", "SKP1" = EXCLUDED."SKP1", "SKP2" = EXCLUDED."SKP2", "SKP3" = EXCLUDED."SKP3",
        "SKP4" = EXCLUDED."SKP4", "SKP5" = EXCLUDED."SKP5", "Tipo" = EXCLUDED."Tipo", "NOMBRELARGO" = coalesce(EXCLUDED."NOMBRELARGO", "M3PRDGENERAL"."NOMBRELARGO");
END $$;

-- LB, LC and LD keep their value when the caller leaves them out.
CREATE OR REPLACE FUNCTION "M3_AUM3PRDLISTA"("IDKATIOS" varchar, "IDLISTA" varchar, "SKU" varchar, "LOTE" varchar, "PRECIO" numeric,
    "LB" numeric DEFAULT NULL, "LC" numeric DEFAULT NULL, "LD" numeric DEFAULT NULL)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKU" = "M3_AUM3PRDLISTA"."SKU") THEN
        RAISE EXCEPTION 'El producto % no existe', "SKU";
    END IF;
    INSERT INTO "M3PRDLISTA" VALUES ("IDKATIOS", "IDLISTA", "SKU", coalesce(nullif("LOTE", ''), '1'), coalesce("PRECIO", 0), "LB", "LC", "LD")
    ON CONFLICT ("IdKatios", "IDLISTA", "SKU", "Lote") DO UPDATE SET "PRECIO" = EXCLUDED."PRECIO", "LB" = coalesce(EXCLUDED."LB", "M3PRDLISTA"."LB"),
        "LC" = coalesce(EXCLUDED."LC", "M3PRDLISTA"."LC"), "LD" = coalesce(EXCLUDED."LD", "M3PRDLISTA"."LD");
END $$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRDPRESENTACIONES"("IDKATIOS" varchar, "IDLISTA" varchar, "SKU" varchar, "LOTE" varchar, "NIVELPRS" varchar, "VALOR" numeric, "TOPE" integer)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PrcPresent" VALUES ("IDKATIOS", "IDLISTA", "SKU", coalesce(nullif("LOTE", ''), '1'), "NIVELPRS", "VALOR", "TOPE")
    ON CONFLICT ("IdKatios", "IDLISTA", "SKU", "Lote", "NIVELPRS") DO UPDATE SET "Valor" = EXCLUDED."Valor", "TOPE" = EXCLUDED."TOPE"
    RETURNING NULL::text;
$$;

CREATE OR REPLACE FUNCTION "M3_AUM3PGenAdicionales"("IDKATIOS" varchar, "SKU" varchar, "LOTE" varchar, "ATRIBUTO" varchar, "VALOR" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PGenAdicionales" VALUES ("IDKATIOS", "SKU", coalesce(nullif("LOTE", ''), '1'), "ATRIBUTO", "VALOR")
    ON CONFLICT ("IdKatios", "SKU", "Lote", "Atributo") DO UPDATE SET "Valor" = EXCLUDED."Valor"
    RETURNING NULL::text;
$$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRDADICIONALES"("IDKATIOS" varchar, "SKP1" varchar, "ATRIBUTO" varchar, "VALOR" varchar, "NIVEL1" integer, "NIVEL2" integer, "TIPO" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PRDADICIONALES" VALUES ("IDKATIOS", "SKP1", "ATRIBUTO", "VALOR", coalesce("NIVEL1", 0), coalesce("NIVEL2", 0), "TIPO", now())
    ON CONFLICT ("IdKatios", "SKP1", "Atributo", "NIVEL1", "NIVEL2") DO UPDATE SET "Valor" = EXCLUDED."Valor", "Tipo" = EXCLUDED."Tipo", "FechaRegistro" = now()
    RETURNING NULL::text;
$$;

CREATE OR REPLACE FUNCTION "m3_auCodsXPrd"("ID_LORRINIX" varchar, "ID_CODIGO" varchar, "SKU" varchar, "LOTE" varchar, "VALOR" varchar, "CANTIDAD" varchar DEFAULT '1')
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF EXISTS (SELECT 1 FROM "M3CodsXPRD" c WHERE c."IdKatios" = "ID_LORRINIX" AND c."IdCodigo" = "ID_CODIGO" AND c."Valor" = "VALOR" AND c."SKU" <> "m3_auCodsXPrd"."SKU") THEN
        RAISE EXCEPTION 'El codigo % ya pertenece a otro producto', "VALOR";
    END IF;
    INSERT INTO "M3CodsXPRD" VALUES ("ID_LORRINIX", "ID_CODIGO", "SKU", coalesce(nullif("LOTE", ''), '1'), "VALOR", coalesce("CANTIDAD", '1'))
    ON CONFLICT ("IdKatios", "IdCodigo", "SKU", "Lote") DO UPDATE SET "Valor" = EXCLUDED."Valor", "Cantidad" = EXCLUDED."Cantidad";
END $$;

CREATE OR REPLACE FUNCTION "M3_AUM3SaldosItemUb"("IDKATIOS" varchar, "UBICACION" varchar, "ITEM" varchar, "LOTE" varchar, "CONCEPTO" varchar, "VALOR" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3SaldosItemUb" VALUES ("IDKATIOS", "UBICACION", "ITEM", coalesce(nullif("LOTE", ''), '1'), "CONCEPTO", coalesce("VALOR", '0'))
    ON CONFLICT ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto") DO UPDATE SET "Valor" = EXCLUDED."Valor"
    RETURNING NULL::text;
$$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRDPACKDET"("IDKATIOS" varchar, "SKU" varchar, "LOTE" varchar, "SKUHIJO" varchar, "LOTEHIJO" varchar, "CANTIDAD" integer,
    "TIPOPACK" varchar, "IDGRP" varchar, "ORDEN" integer, "VALORADICIONAL" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKU" = "SKUHIJO") THEN
        RAISE EXCEPTION 'El producto % del paquete no existe', "SKUHIJO";
    END IF;
    INSERT INTO "M3PRDPACKDET" VALUES ("IDKATIOS", "SKU", coalesce(nullif("LOTE", ''), '1'), "SKUHIJO", coalesce(nullif("LOTEHIJO", ''), '1'), coalesce("CANTIDAD", 1),
        "TIPOPACK", "IDGRP", coalesce("ORDEN", 0), coalesce("VALORADICIONAL", 0))
    ON CONFLICT ("IdKatios", "SKU", "Lote", "SKUHIJO", "LOTEHIJO") DO UPDATE SET "Cantidad" = EXCLUDED."Cantidad", "TIPOPACK" = EXCLUDED."TIPOPACK",
        "IDGRP" = EXCLUDED."IDGRP", "Orden" = EXCLUDED."Orden", "VALORADICIONAL" = EXCLUDED."VALORADICIONAL";
END $$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRDPACKREGLAS"("IDKATIOS" varchar, "IDGRP" varchar, "JCONFIGURACION" text)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PRDPACKREGLAS" VALUES ("IDKATIOS", "IDGRP", "JCONFIGURACION")
    ON CONFLICT ("IdKatios", "IDGRP") DO UPDATE SET "JConfiguracion" = EXCLUDED."JConfiguracion"
    RETURNING NULL::text;
$$;

-- A family hidden from the web is excluded at every location that sells on the web; shown again,
-- those exclusions go.
CREATE OR REPLACE FUNCTION "excluirProductosXUbicacionWeb"("IDKATIOS" varchar, "SKP1" varchar, "DISABLED" boolean DEFAULT false)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF "DISABLED" THEN
        INSERT INTO "M3ExcPrdXUbic" SELECT u."IdKatios", u."IDUbicacion", "SKP1", '*' FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."APLWeb"
        ON CONFLICT DO NOTHING;
    ELSE
        DELETE FROM "M3ExcPrdXUbic" e USING "M3Ubicaciones" u WHERE e."IdKatios" = "IDKATIOS" AND e."SKP1" = "excluirProductosXUbicacionWeb"."SKP1" AND e."SKP2" = '*'
            AND u."IdKatios" = e."IdKatios" AND u."IDUbicacion" = e."IDUbicacion" AND u."APLWeb";
    END IF;
END $$;

-- Product lookups. Each answers one M3GRP a family (nothing when none matches: the route then
-- answers its own "No hay informacion").
CREATE OR REPLACE FUNCTION "Get_M3ProductoEspecBySKU"("IDKATIOS" varchar, "SKU" varchar, "IDUBICACION" varchar DEFAULT '-1', "APLEXC" boolean DEFAULT true,
    "IDPAQUETE" varchar DEFAULT '-1', "FechaLPrecio" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    -- A package (Websites' RNCouch.getM3prdBySKU) gives its list as the item's default one.
    SELECT "M3XmlGrp"("IDKATIOS", g."SKP1", g."SKU", "IDUBICACION",
           coalesce((SELECT min(lp."IDLISTA") FROM "M3ListaPrecios" lp WHERE lp."IdKatios" = "IDKATIOS" AND lp."IdPaquete" = upper("IDPAQUETE")), "IDPAQUETE"), "APLEXC")
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKU" = "Get_M3ProductoEspecBySKU"."SKU" LIMIT 1
$$;

CREATE OR REPLACE FUNCTION "GET_M3ProductoBySKU"("IDKATIOS" varchar, "SKP1" varchar, "TIPO" varchar DEFAULT NULL, "ID_UBICACION" varchar DEFAULT '-1', "APLEXC" boolean DEFAULT true)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", p."SKP1", NULL, "ID_UBICACION", NULL, "APLEXC")
      FROM "M3PRDGRP" p WHERE p."IdKatios" = "IDKATIOS" AND p."SKP1" = "GET_M3ProductoBySKU"."SKP1" AND coalesce("TIPO", '') IN ('', p."Tipo")
$$;

CREATE OR REPLACE FUNCTION "GET_M3ProductoBySKP2"("IDKATIOS" varchar, "SKP1" varchar, "SKP2" varchar, "TIPO" varchar DEFAULT NULL, "ID_UBICACION" varchar DEFAULT '-1', "APLEXC" boolean DEFAULT true)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlGrp"("IDKATIOS", g."SKP1", g."SKU", "ID_UBICACION", NULL, "APLEXC"), '' ORDER BY g."SKU")
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKP1" = "GET_M3ProductoBySKP2"."SKP1" AND g."SKP2" = "GET_M3ProductoBySKP2"."SKP2"
       AND coalesce("TIPO", '') IN ('', g."Tipo")
    HAVING count(*) > 0
$$;

-- A family chosen at random among those with stock at the location.
CREATE OR REPLACE FUNCTION "GET_M3ProductoRandomBySKU"("IDKATIOS" varchar, "ID_UBICACION" varchar)
RETURNS SETOF text LANGUAGE sql VOLATILE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", x."SKP1", NULL, "ID_UBICACION", NULL, true)
      FROM (SELECT DISTINCT g."SKP1" FROM "M3PRDGENERAL" g JOIN "M3SaldosItemUb" s ON s."IdKatios" = g."IdKatios" AND s."Item" = g."SKU"
             WHERE g."IdKatios" = "IDKATIOS" AND s."Ubicacion" = "ID_UBICACION" AND s."Concepto" = 'CANTIDAD' AND s."Valor"::numeric > 0) x
     ORDER BY random() LIMIT 1
$$;

-- An item by its SKU or by one of its codes.
CREATE OR REPLACE FUNCTION "Get_M3ProductoEspecByCode"("IDKATIOS" varchar, "CODIGO" varchar, "ID_UBICACION" varchar DEFAULT '-1', "FechaLPrecio" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", g."SKP1", g."SKU", "ID_UBICACION", NULL, false)
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS"
       AND (g."SKU" = "CODIGO" OR g."SKU" IN (SELECT c."SKU" FROM "M3CodsXPRD" c WHERE c."IdKatios" = "IDKATIOS" AND c."Valor" = "CODIGO"))
     ORDER BY g."SKU"
$$;

CREATE OR REPLACE FUNCTION "GET_M3PrdListaBySKU"("IDKATIOS" varchar, "SKU" varchar, "IDLISTA" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", g."SKP1", g."SKU", '-1', "IDLISTA", false)
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKU" = "GET_M3PrdListaBySKU"."SKU" LIMIT 1
$$;

-- The families a search finds: by name (SQL Server LIKE wildcards), by type (a comma list), priced
-- in the list asked, and with stock at the location (1) or anywhere (2) when asked.
CREATE OR REPLACE FUNCTION "M3BuscarFamilias"(pk varchar, pbusqueda varchar, pubic varchar, ptipos varchar, plista varchar, pfiltrar numeric, pcodigos boolean)
RETURNS SETOF varchar LANGUAGE sql STABLE AS $$
    SELECT p."SKP1" FROM "M3PRDGRP" p
     WHERE p."IdKatios" = pk AND p."Estado"
       AND (coalesce(pbusqueda, '') = '' OR p."Nombre" ILIKE '%' || pbusqueda || '%' OR p."SKP1" ILIKE pbusqueda
            OR EXISTS (SELECT 1 FROM "M3PRDGENERAL" g WHERE g."IdKatios" = pk AND g."SKP1" = p."SKP1"
                       AND (g."NOMBRE1" ILIKE '%' || pbusqueda || '%' OR (pcodigos AND (g."SKU" ILIKE pbusqueda
                            OR EXISTS (SELECT 1 FROM "M3CodsXPRD" c WHERE c."IdKatios" = pk AND c."SKU" = g."SKU" AND c."Valor" = pbusqueda))))))
       AND (coalesce(ptipos, '') = '' OR p."Tipo" = ANY (string_to_array(replace(ptipos, ' ', ''), ',')))
       AND (coalesce(plista, '') IN ('', '-1') OR EXISTS (SELECT 1 FROM "M3PRDGENERAL" g JOIN "M3PRDLISTA" l ON l."IdKatios" = g."IdKatios" AND l."SKU" = g."SKU"
                WHERE g."IdKatios" = pk AND g."SKP1" = p."SKP1" AND l."IDLISTA" = plista))
       AND (coalesce(pfiltrar, 0) = 0 OR EXISTS (SELECT 1 FROM "M3PRDGENERAL" g JOIN "M3SaldosItemUb" s ON s."IdKatios" = g."IdKatios" AND s."Item" = g."SKU"
                WHERE g."IdKatios" = pk AND g."SKP1" = p."SKP1" AND s."Concepto" = 'CANTIDAD' AND s."Valor"::numeric > 0 AND (pfiltrar = 2 OR s."Ubicacion" = pubic)))
     ORDER BY p."Nombre", p."SKP1"
$$;

CREATE OR REPLACE FUNCTION "GET_M3PrdListaByNombre"("IDKATIOS" varchar, "NOMBRE" varchar, "IDUBICACION" varchar DEFAULT '-1', "TIPOS" varchar DEFAULT '',
    "IDLISTA" varchar DEFAULT '-1', "FILTRARINVUBIC" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", f, NULL, "IDUBICACION", "IDLISTA", true)
      FROM "M3BuscarFamilias"("IDKATIOS", "NOMBRE", "IDUBICACION", "TIPOS", "IDLISTA", "FILTRARINVUBIC", false) f
$$;

CREATE OR REPLACE FUNCTION "cargarListPrdByGeneric"("IDKATIOS" varchar, "BUSQUEDA" varchar, "IDUBICACION" varchar DEFAULT '-1', "TIPOS" varchar DEFAULT '',
    "IDLISTA" varchar DEFAULT '-1', "FILTRARINVUBIC" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", f, NULL, "IDUBICACION", "IDLISTA", true)
      FROM "M3BuscarFamilias"("IDKATIOS", "BUSQUEDA", "IDUBICACION", "TIPOS", "IDLISTA", "FILTRARINVUBIC", true) f
$$;

-- Families by name; TOP limits how many (0: all).
CREATE OR REPLACE FUNCTION "Get_M3PrdGrpByNombre"("IDKATIOS" varchar, "NOMBRE" varchar, "TOP" varchar DEFAULT '0')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", f, NULL, '-1', NULL, false)
      FROM "M3BuscarFamilias"("IDKATIOS", "NOMBRE", '-1', '', '-1', 0, false) f
     LIMIT nullif(coalesce(nullif("TOP", ''), '0')::int, 0)
$$;

-- The items whose name matches, grouped under their family.
CREATE OR REPLACE FUNCTION "get_m3_prd_by_nombre_agrupado"("IDKATIOS" varchar, "NOMBRE" varchar, "IDUBICACION" varchar DEFAULT '0', "FILTRARINVUBIC" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", f, NULL, nullif("IDUBICACION", '0'), NULL, false)
      FROM "M3BuscarFamilias"("IDKATIOS", "NOMBRE", "IDUBICACION", '', '-1', "FILTRARINVUBIC", false) f
$$;

CREATE OR REPLACE FUNCTION "GET_M3PrdListaByClasificacion"("IDKATIOS" varchar, "CLASIFICACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"("IDKATIOS", p."SKP1", NULL, '-1', NULL, false)
      FROM "M3PRDGRP" p WHERE p."IdKatios" = "IDKATIOS" AND p."Estado"
       AND ("GET_M3PrdListaByClasificacion"."CLASIFICACION" = ANY (string_to_array(replace(p."CLASIFICACION", ' ', ''), ','))
            OR EXISTS (SELECT 1 FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = p."IdKatios" AND a."SKP1" = p."SKP1" AND a."Valor" = "GET_M3PrdListaByClasificacion"."CLASIFICACION"))
     ORDER BY p."Nombre"
$$;

-- The families that hold an item with the code; WITHOUTREG when none.
CREATE OR REPLACE FUNCTION "GET_M3PRDSWITHFILTERS"("IDKATIOS" varchar, "VALUECOD" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT coalesce(string_agg(DISTINCT xmlelement(name "M3GRP", xmlattributes(g."SKP1" AS "SKP1", g."Tipo" AS "TIPO"))::text, ''), '<WITHOUTREG/>')
      FROM "M3CodsXPRD" c JOIN "M3PRDGENERAL" g ON g."IdKatios" = c."IdKatios" AND g."SKU" = c."SKU"
     WHERE c."IdKatios" = "IDKATIOS" AND c."Valor" = "VALUECOD"
$$;

-- How many of each item of the family there are at the location.
CREATE OR REPLACE FUNCTION "M3_GETCANTIDADBYSKP1"("IDKATIOS" varchar, "UBICACION" numeric, "SKP1" varchar, "TIPO" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "DISPONIBILIDAD", xmlattributes(g."SKU" AS "SKU", g."Lote" AS "LOTE", coalesce(g."SKP2", '') AS "SKP2", coalesce(g."SKP3", '') AS "SKP3",
               (SELECT coalesce(sum(s."Valor"::numeric), 0) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = g."IdKatios" AND s."Item" = g."SKU" AND s."Lote" = g."Lote"
                   AND s."Concepto" = 'CANTIDAD' AND s."Ubicacion" = "UBICACION"::text) AS "CANTIDAD"))::text, '' ORDER BY g."SKU")
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "IDKATIOS" AND g."SKP1" = "M3_GETCANTIDADBYSKP1"."SKP1" AND coalesce("TIPO", '') IN ('', g."Tipo")
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "GetCategoriasAsociadasBySKP1"("IDKATIOS" varchar, "SKP1" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "CATEGORIA", xmlattributes(c."Tipo" AS "TIPO", c."PADRE" AS "PADRE", c."HIJO" AS "HIJO", c."Descripcion" AS "DESCRIPCION", c."Atributo" AS "ATRIBUTO"))::text, '' ORDER BY c."Tipo", c."HIJO")
      FROM "M3CLASIFICA" c JOIN "M3PRDGRP" p ON p."IdKatios" = c."IdKatios" AND p."SKP1" = "GetCategoriasAsociadasBySKP1"."SKP1"
     WHERE c."IdKatios" = "IDKATIOS"
       AND (c."HIJO" = ANY (string_to_array(replace(p."CLASIFICACION", ' ', ''), ','))
            OR EXISTS (SELECT 1 FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = p."IdKatios" AND a."SKP1" = p."SKP1" AND a."Atributo" = c."Atributo" AND a."Valor" = c."HIJO"))
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "Get_M3SKPlantillaBySKUID"("IDKATIOS" varchar, "SKUID" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3SKPlantilla", xmlattributes(t."SKUID" AS "SKUID", t."Plantilla" AS "Plantilla", t."Descripcion" AS "Descripcion",
               t."Caracteres" AS "Caracteres", t."CLAImagenes" AS "CLAImagenes", t."DEFSKU" AS "DEFSKU"))::text, '' ORDER BY t."Plantilla")
      FROM "M3SKPlantilla" t WHERE t."IdKatios" = "IDKATIOS" AND t."SKUID" = "Get_M3SKPlantillaBySKUID"."SKUID"
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "getSKPlantillaByTipo"("IDKATIOS" varchar, "TIPOSK" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "Get_M3SKPlantillaBySKUID"("IDKATIOS", "TIPOSK") $$;

CREATE OR REPLACE FUNCTION "Get_M3MultimediaByPath"("IDKATIOS" varchar, "IDPRODUCTO" varchar, "PATH" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "MULTIMEDIA", xmlattributes(m."Path" || '/' || m."Codigo" AS "FullPath", m."Codigo" AS "Codigo", m."Orden" AS "Orden"))::text, '' ORDER BY m."Orden")
      FROM "M3Multimedia" m WHERE m."IdKatios" = "IDKATIOS" AND m."IdProducto" = "IDPRODUCTO" AND (coalesce("PATH", '') = '' OR m."Path" = "PATH")
    HAVING count(*) > 0
$$;

-- The pack lines of a SKU.
CREATE OR REPLACE FUNCTION "GetPackDetBySKU"("IDKATIOS" varchar, "SKU" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3PACK", xmlattributes(d."SKU" AS "SKU", d."Lote" AS "LOTE", d."SKUHIJO" AS "SKUHIJO", d."LOTEHIJO" AS "LOTEHIJO",
               g."NOMBRE1" AS "NOMBRE", d."Cantidad" AS "CANTIDAD", d."TIPOPACK" AS "TIPOPACK", d."IDGRP" AS "IDGRP", d."Orden" AS "ORDEN"))::text, '' ORDER BY d."Orden")
      FROM "M3PRDPACKDET" d LEFT JOIN "M3PRDGENERAL" g ON g."IdKatios" = d."IdKatios" AND g."SKU" = d."SKUHIJO" AND g."Lote" = d."LOTEHIJO"
     WHERE d."IdKatios" = "IDKATIOS" AND d."SKU" = "GetPackDetBySKU"."SKU"
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3_GETPRDPACKREGLAS"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3PackReglas", xmlattributes(r."IDGRP" AS "IDGRP", r."JConfiguracion" AS "JCONFIGURACION"))::text, '' ORDER BY r."IDGRP")
      FROM "M3PRDPACKREGLAS" r WHERE r."IdKatios" = "IDKATIOS" HAVING count(*) > 0
$$;

-- Classifications: the attributes that classify families, the categories under one, the extra
-- options (attributes with their values) and the families that carry an attribute.
CREATE OR REPLACE FUNCTION "get_clasification_attributes"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "ATRIBUTO", xmlattributes(x."Atributo" AS "NOMBRE", x.n AS "CATEGORIAS"))::text, '' ORDER BY x."Atributo")
      FROM (SELECT c."Atributo", count(*) n FROM "M3CLASIFICA" c WHERE c."IdKatios" = "IDKATIOS" AND c."Atributo" IS NOT NULL GROUP BY c."Atributo") x
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "get_clasification_categories"("IDKATIOS" varchar, "ATTRIBUTE" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "CATEGORIA", xmlattributes(c."HIJO" AS "ID", c."Descripcion" AS "DESCRIPCION", c."PADRE" AS "PADRE",
               (SELECT count(DISTINCT a."SKP1") FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = c."IdKatios" AND a."Atributo" = c."Atributo" AND a."Valor" = c."HIJO") AS "PRODUCTOS"))::text, '' ORDER BY c."HIJO")
      FROM "M3CLASIFICA" c WHERE c."IdKatios" = "IDKATIOS" AND c."Atributo" = "ATTRIBUTE"
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "getOpcionesAdicionales"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "OPCION", xmlattributes(x."Atributo" AS "ATRIBUTO", x.v AS "VALORES"))::text, '' ORDER BY x."Atributo")
      FROM (SELECT a."Atributo", string_agg(DISTINCT a."Valor", '|') v FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = "IDKATIOS" AND a."Atributo" NOT LIKE '\_%' GROUP BY a."Atributo") x
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "getAtributosAdicionales"("IDKATIOS" varchar, "ATTRIBUTE" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "VALOR", xmlattributes(x."Valor" AS "VALOR", x.n AS "PRODUCTOS"))::text, '' ORDER BY x."Valor")
      FROM (SELECT a."Valor", count(DISTINCT a."SKP1") n FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = "IDKATIOS" AND a."Atributo" = "ATTRIBUTE" GROUP BY a."Valor") x
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "getAdicionalesBySKP1"("IDKATIOS" varchar, "ATRIBUTO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3PrdAdicionales", xmlattributes(a."SKP1" AS "SKP1", p."Nombre" AS "NOMBRE", a."Atributo" AS "ATRIBUTO", a."Valor" AS "VALOR"))::text, '' ORDER BY a."SKP1")
      FROM "M3PRDADICIONALES" a JOIN "M3PRDGRP" p ON p."IdKatios" = a."IdKatios" AND p."SKP1" = a."SKP1"
     WHERE a."IdKatios" = "IDKATIOS" AND a."Atributo" = "getAdicionalesBySKP1"."ATRIBUTO"
    HAVING count(*) > 0
$$;

-- ServGenerales' RNGral.M3GetClasificacion, called by M3's classification route: the tree of one
-- type as CLASIFICACIONES/CATEGORIA.
CREATE OR REPLACE FUNCTION "GET_M3CLASIFICACION"("IDKATIOS" varchar, "TIPO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CLASIFICACIONES", xmlattributes("TIPO" AS "TIPO"),
               xmlagg(xmlelement(name "CATEGORIA", xmlattributes(c."PADRE" AS "PADRE", c."HIJO" AS "HIJO", c."Descripcion" AS "DESCRIPCION", c."Atributo" AS "ATRIBUTO")) ORDER BY c."PADRE", c."HIJO"))::text
      FROM "M3CLASIFICA" c WHERE c."IdKatios" = "IDKATIOS" AND c."Tipo" = "GET_M3CLASIFICACION"."TIPO"
    HAVING count(*) > 0
$$;

-- The whole catalogue: every code of every item (GetAllCodsPRD), every family (M3_GetAllProductos),
-- and the items whose SKU or name holds the filter (getProductos; its caller names no company).
CREATE OR REPLACE FUNCTION "M3_GetAllCodsPRS"("IDKATIOS" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "M3CodsXPRD", xmlattributes(c."IdCodigo" AS "IdCodigo", c."SKU" AS "SKU", c."Lote" AS "LOTE",
               c."Valor" AS "Valor", c."Cantidad" AS "Cantidad")) ORDER BY c."SKU", c."IdCodigo") FROM "M3CodsXPRD" c WHERE c."IdKatios" = $1))::text
$$;

CREATE OR REPLACE FUNCTION "M3_GetAllProductos"("IdLorrinix" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT '<RESPUESTA>' || coalesce(string_agg("M3XmlGrp"($1, p."SKP1", NULL, '-1', NULL, false), '' ORDER BY p."SKP1"), '') || '</RESPUESTA>'
      FROM "M3PRDGRP" p WHERE p."IdKatios" = $1
$$;

CREATE OR REPLACE FUNCTION "GET_PRODUCTOS"("FILTRO" varchar DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "M3PRDGENERAL", xmlattributes(g."IdKatios" AS "IDKATIOS", g."SKU" AS "SKU", g."Lote" AS "LOTE",
               g."NOMBRE1" AS "NOMBRE1", g."SKP1" AS "SKP1", g."Tipo" AS "TIPO")) ORDER BY g."IdKatios", g."SKU")
        FROM "M3PRDGENERAL" g WHERE coalesce($1, '') = '' OR g."SKU" ILIKE '%' || $1 || '%' OR g."NOMBRE1" ILIKE '%' || $1 || '%'))::text
$$;

-- An item by its SKU whose type starts with the letter the caller takes from it (post_M3PrdBySKU).
CREATE OR REPLACE FUNCTION "post_M3PrdBySKU"("IDKATIOS" varchar, "SKU" varchar, "TIPO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlGrp"($1, g."SKP1", g."SKU", '-1', NULL, false)
      FROM "M3PRDGENERAL" g WHERE g."IdKatios" = $1 AND g."SKU" = $2 AND coalesce(g."Tipo", '') ILIKE coalesce($3, '') || '%'
$$;

-- The web catalogue's sync of a location: the items that its processes moved since its last sync
-- (M3Ubicaciones.FechaUltTrxInte), as JSON with their stock there; updateFechaUltTrxIntexUbic marks
-- the sync done.
CREATE OR REPLACE FUNCTION "getSKUByUbicFecha"("idKatios" varchar, "idUbicacion" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce(json_agg(json_build_object('SKU', x."IdProducto", 'LOTE', x."Lote", 'CANTIDAD',
               (SELECT coalesce(sum(s."Valor"::numeric), 0) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = $1 AND s."Ubicacion" = $2 AND s."Item" = x."IdProducto"
                   AND s."Lote" = x."Lote" AND s."Concepto" = 'CANTIDAD')) ORDER BY x."IdProducto"), '[]')::text
      FROM (SELECT DISTINCT e."IdProducto", coalesce(e."Lote", '1') "Lote" FROM "M3PEncItems" e
              JOIN "M3Procesos" p ON p."IdKatios" = e."IdKatios" AND p."IdM3" = e."IdM3" AND p."TMIdProceso" = e."TMIdProceso"
             WHERE e."IdKatios" = $1 AND p."Ubic1" = $2
               AND p."Fecha" > coalesce((SELECT u."FechaUltTrxInte" FROM "M3Ubicaciones" u WHERE u."IdKatios" = $1 AND u."IDUbicacion" = $2), '-infinity')) x
$$;

-- The location whose stock serves a location (action CUBICINV), itself when none is set.
CREATE OR REPLACE FUNCTION "M3_CUbicXInventario"("IDKATIOS" varchar, "IDUBICACION" numeric)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlattributes(coalesce((SELECT i."IDUbiInventario" FROM "M3UbiInventario" i
               WHERE i."IdKatios" = $1 AND i."IDUbicacion" = $2::text), $2::text) AS "UBICACION"))::text
$$;

CREATE OR REPLACE FUNCTION "M3_AddM3OtClasificaciones"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iID" integer, "iIdProducto" varchar,
    "iValor" numeric, "iNombre" varchar, "iCantidad" bigint)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3OtClasificaciones" VALUES ($1, $2, $3, $4, $5, coalesce($6, 0), $7, coalesce($8, 0))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "ID") DO UPDATE SET "IdProducto" = EXCLUDED."IdProducto", "Valor" = EXCLUDED."Valor",
        "Nombre" = EXCLUDED."Nombre", "Cantidad" = EXCLUDED."Cantidad"
    RETURNING NULL::text
$$;

-- The picking rules' stock of an order's lines: at the store of the order's postal code (its
-- dynamic field CodPostal, the store's CodPostal or COD_POSTALES), or at every active store.
CREATE OR REPLACE FUNCTION "M3XmlProductosUbic"(pk varchar, pidm3 varchar, pproceso varchar, pubic varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(xmlelement(name "Producto", xmlattributes(e."ID" AS "IdEnc", e."IdProducto" AS "SKU", pubic AS "Ubicacion",
               (SELECT coalesce(sum(s."Valor"::numeric), 0) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = pk AND s."Ubicacion" = pubic AND s."Item" = e."IdProducto"
                   AND s."Lote" = coalesce(e."Lote", '1') AND s."Concepto" = 'CANTIDAD') AS "Cantidad")) ORDER BY e."ID")
      FROM "M3PEncItems" e WHERE e."IdKatios" = pk AND e."IdM3" = pidm3 AND e."TMIdProceso" = pproceso
$$;

CREATE OR REPLACE FUNCTION "reglaTIENDA_CP"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT "M3XmlProductosUbic"($1, $2, $3, u."IDUbicacion")
        FROM "M3Ubicaciones" u, "M3PDinamicas" d
       WHERE u."IdKatios" = $1 AND u."Estado" = 1 AND d."IdKatios" = $1 AND d."IdM3" = $2 AND d."TMIdProceso" = $3 AND upper(d."Nombre") = 'CODPOSTAL'
         AND (u."CodPostal" = d."Valor" OR EXISTS (SELECT 1 FROM "M3UbiAdicionales" a WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion"
              AND a."Atributo" = 'COD_POSTALES' AND d."Valor" = ANY (string_to_array(replace(a."Valor", ' ', ''), ','))))
       ORDER BY u."IDUbicacion" LIMIT 1))::text
$$;

CREATE OR REPLACE FUNCTION "reglaTIENDA_MAY_CANTIDAD"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "Ubicacion", xmlattributes(u."IDUbicacion" AS "IDUbicacion"),
               "M3XmlProductosUbic"($1, $2, $3, u."IDUbicacion")) ORDER BY u."IDUbicacion")
        FROM "M3Ubicaciones" u WHERE u."IdKatios" = $1 AND u."Estado" = 1))::text
$$;

CREATE OR REPLACE FUNCTION "updateFechaUltTrxIntexUbic"("idKatios" varchar, "idUbicacion" varchar)
RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "M3Ubicaciones" SET "FechaUltTrxInte" = localtimestamp WHERE "IdKatios" = $1 AND "IDUbicacion" = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'La ubicacion % no existe', $2; END IF;
END $$;

-- The image server of the company: the CUNAIMGS row of its application versions.
CREATE TABLE IF NOT EXISTS "TVersionApl" (
    "IdKatios"     varchar(20)  NOT NULL,
    "APL"          varchar(50)  NOT NULL,
    "TipoConexion" varchar(10)  NOT NULL DEFAULT 'http',
    "FTPDescarga"  varchar(200),
    "Version"      varchar(50),
    PRIMARY KEY ("IdKatios", "APL")
);

CREATE OR REPLACE FUNCTION "Get_PathServidorImagenes"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "TVERSIONAPL", xmlattributes(concat(v."TipoConexion", '://', v."FTPDescarga", '/Imagenes/', v."IdKatios", '/') AS "PATHSERV"))::text
      FROM "TVersionApl" v WHERE v."IdKatios" = "IDKATIOS" AND v."APL" = 'CUNAIMGS'
$$;

-- ============================================================ procedures: the store
-- A location as M3UBICACION (M3Ubicacion's model), with its extra fields and its hubs (one hub
-- when phub is given; none when not pcompleta).
CREATE OR REPLACE FUNCTION "M3XmlUbicacion"(pk varchar, pubic varchar, phub varchar, pcompleta boolean)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3UBICACION", xmlattributes(u."IDUbicacion" AS "IDUbicacion", u."Nombre" AS "Nombre", u."TipoUbicacion" AS "TipoUbicacion",
               u."TDocAdmin" AS "TDocAdmin", u."NDocAdmin" AS "NDocAdmin", u."JConfiguracion" AS "JConfiguracion", u."Estado" AS "Estado",
               u."DocumentoID" AS "DocumentoID", coalesce(u."FechaTrabajo", date_trunc('day', localtimestamp)) AS "FechaTrabajo", u."APLUbicExternas" AS "APLUbicExternas",
               u."CodPostal" AS "CodPostal", u."Direccion" AS "Direccion"),
           CASE WHEN pcompleta THEN (SELECT xmlagg(xmlelement(name "M3UbiAdicionales", xmlattributes(a."Atributo" AS "Atributo", a."Valor" AS "Valor")) ORDER BY a."Atributo")
              FROM "M3UbiAdicionales" a WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion") END,
           CASE WHEN pcompleta THEN (SELECT xmlagg(xmlelement(name "M3HUBS", xmlattributes(h."IdHub" AS "IdHub", h."APLPropios" AS "APLPropios", h."Configuracion" AS "Configuracion",
                      h."Tipo" AS "Tipo", h."Estado" AS "Estado", h."Base" AS "Base", h."TdocActivo" AS "TdocActivo", h."NdocActivo" AS "NdocActivo")) ORDER BY h."IdHub")
              FROM "M3Hubs" h WHERE h."IdKatios" = u."IdKatios" AND h."IDUbicacion" = u."IDUbicacion" AND (phub IS NULL OR h."IdHub" = phub)) END)
      FROM "M3Ubicaciones" u WHERE u."IdKatios" = pk AND u."IDUbicacion" = pubic
$$;

-- '*' answers every location.
CREATE OR REPLACE FUNCTION "Get_M3Ubicaciones"("IDKATIOS" varchar, "IDUBICACION" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg("M3XmlUbicacion"(u."IdKatios", u."IDUbicacion", NULL, true) ORDER BY u."IDUbicacion")
        FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND "IDUBICACION" IN ('*', u."IDUbicacion")))::text
$$;

CREATE OR REPLACE FUNCTION "M3Get_M3UbicacionesCompleta"("IDKATIOS" varchar, "IDUBICACION" varchar, "IDHUB" numeric)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlUbicacion"("IDKATIOS", "IDUBICACION", "IDHUB"::text, true)::text
      FROM "M3Hubs" h WHERE h."IdKatios" = "IDKATIOS" AND h."IDUbicacion" = "IDUBICACION" AND h."IdHub" = "IDHUB"::text
$$;

CREATE OR REPLACE FUNCTION "M3_GETUBICACIONYHUB"("IDKATIOS" varchar, "IDUBICACION" varchar, "IDHUB" numeric)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "M3Get_M3UbicacionesCompleta"("IDKATIOS", "IDUBICACION", "IDHUB") $$;

CREATE OR REPLACE FUNCTION "M3_GETUBICACIONCOMPLETE"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlUbicacion"(u."IdKatios", u."IDUbicacion", NULL, true)::text FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" ORDER BY u."IDUbicacion"
$$;

CREATE OR REPLACE FUNCTION "M3_GETUBICACIONSIMPLE"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlUbicacion"(u."IdKatios", u."IDUbicacion", NULL, false)::text FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."Estado" = 1 ORDER BY u."IDUbicacion"
$$;

-- The open locations that sell on the web, and those that serve a postal code.
CREATE OR REPLACE FUNCTION "m3_getUbicacionesWeb"("IDKATIOS" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg("M3XmlUbicacion"(u."IdKatios", u."IDUbicacion", NULL, false) ORDER BY u."IDUbicacion")
        FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."APLWeb" AND u."Estado" = 1))::text
$$;

CREATE OR REPLACE FUNCTION "m3_getUbicacionesByCodPostal"("IDKATIOS" varchar, "CODPOSTAL" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg("M3XmlUbicacion"(u."IdKatios", u."IDUbicacion", NULL, false) ORDER BY u."IDUbicacion")
        FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."Estado" = 1
         AND (u."CodPostal" = "CODPOSTAL" OR EXISTS (SELECT 1 FROM "M3UbiAdicionales" a WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion"
              AND a."Atributo" = 'COD_POSTALES' AND "CODPOSTAL" = ANY (string_to_array(replace(a."Valor", ' ', ''), ','))))))::text
$$;

CREATE OR REPLACE FUNCTION "get_XmlConfig_x_IdUbicacion"("IDKATIOS" varchar, "IDUBICACION" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT u."XMLConfig" FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."IDUbicacion" = "IDUBICACION"
$$;

-- The location's JSON configuration, replaced whole (the CRUD of banners and carousels).
CREATE OR REPLACE FUNCTION "upd_JConf_M3Ubicaciones"("IDKATIOS" varchar, "IDUBICACION" varchar, "JCONF" text)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE "M3Ubicaciones" u SET "JConfiguracion" = "JCONF" WHERE u."IdKatios" = "IDKATIOS" AND u."IDUbicacion" = "IDUBICACION";
    IF NOT FOUND THEN RAISE EXCEPTION 'La ubicacion % no existe', "IDUBICACION"; END IF;
END $$;

-- Creates or updates a hub of an existing location.
CREATE OR REPLACE PROCEDURE "M3_IUHUB"("IDKATIOS" varchar, "IDUBICACION" varchar, "IDHUB" varchar, "APLPROPIOS" varchar, "CONFIGURACION" text, "TIPO" varchar,
    "ESTADO" varchar, "BASE" numeric, "TDOCACTIVO" varchar DEFAULT '', "NDOCACTIVO" varchar DEFAULT '')
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."IDUbicacion" = "IDUBICACION") THEN
        RAISE EXCEPTION 'La ubicacion % no existe', "IDUBICACION";
    END IF;
    INSERT INTO "M3Hubs" VALUES ("IDKATIOS", "IDUBICACION", "IDHUB", "APLPROPIOS", "CONFIGURACION", coalesce(nullif("TIPO", ''), 'HUB'), coalesce(nullif("ESTADO", ''), '1')::int,
        coalesce("BASE", 0), nullif("TDOCACTIVO", ''), nullif("NDOCACTIVO", ''))
    ON CONFLICT ("IdKatios", "IDUbicacion", "IdHub") DO UPDATE SET "APLPropios" = EXCLUDED."APLPropios", "Configuracion" = EXCLUDED."Configuracion",
        "Tipo" = EXCLUDED."Tipo", "Estado" = EXCLUDED."Estado", "Base" = EXCLUDED."Base", "TdocActivo" = EXCLUDED."TdocActivo", "NdocActivo" = EXCLUDED."NdocActivo";
END $$;

CREATE OR REPLACE FUNCTION "M3GET_LISTAPRECIOS"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "ROOT", xmlagg(xmlelement(name "PRECEDENCIA", xmlattributes(l."IDLISTA" AS "IDLISTA", l."Nombre" AS "NOMBRE", l."PRECEDENCIA" AS "PRECEDENCIA"))
               ORDER BY l."PRECEDENCIA", l."IDLISTA"))::text
      FROM "M3ListaPrecios" l WHERE l."IdKatios" = "IDKATIOS" HAVING count(*) > 0
$$;

-- The price lists that apply at a location (its own and the company's '*'), as CONFIGLP.
CREATE OR REPLACE FUNCTION "M3_GetConfigLP"("IDKATIOS" varchar, "UBICACION" varchar DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN "UBICACION" IS NULL THEN xmlelement(name "RESPUESTA", x)::text ELSE x::text END
      FROM (SELECT xmlagg(xmlelement(name "CONFIGLP", xmlattributes(c."IDUbicacion" AS "IDUBICACION", c."IDLISTA" AS "IDLISTA", l."Nombre" AS "NOMBRE",
                       l."PRECEDENCIA" AS "PRECEDENCIA", c."Condiciones" AS "CONDICIONES")) ORDER BY l."PRECEDENCIA", c."IDLISTA") x
              FROM "M3ConfigLP" c JOIN "M3ListaPrecios" l ON l."IdKatios" = c."IdKatios" AND l."IDLISTA" = c."IDLISTA"
             WHERE c."IdKatios" = "IDKATIOS" AND ("UBICACION" IS NULL OR c."IDUbicacion" IN ('*', "UBICACION"))) t
$$;

CREATE OR REPLACE FUNCTION "M3get_formas_Envio"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3FormasEnvio", xmlattributes(f."IdFormaEnvio" AS "IdFormaEnvio", f."Nombre" AS "Nombre", f."Costo" AS "Costo",
               f."MontoMinimo" AS "MontoMinimo", f."CodPostales" AS "CodPostales", f."SKUEnvio" AS "SKUEnvio", f."Configuracion" AS "Configuracion"))::text, '' ORDER BY f."IdFormaEnvio")
      FROM "M3FormasEnvio" f WHERE f."IdKatios" = "IDKATIOS" HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3XmlFormaPago"(pk varchar, pid integer)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3FormasPago", xmlattributes(f."ID" AS "ID", f."Nombre" AS "Nombre", f."Propiedades" AS "Propiedades",
               f."Configuracion" AS "Configuracion", f."ConfigFE" AS "ConfigFE"))
      FROM "M3FormasPago" f WHERE f."IdKatios" = pk AND f."ID" = pid
$$;

-- The payment forms a process offers in a sub-state ('*' rows for any), at a location; without a
-- process, every form of the company.
CREATE OR REPLACE FUNCTION "get_formas_pago_x_proceso_y_ubic"("IDKATIOS" varchar, "IDPROCESO" varchar, "SUBESTADO" varchar, "IDUBICACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlFormaPago"("IDKATIOS", f."ID")::text, '' ORDER BY f."ID")
      FROM "M3FormasPago" f
     WHERE f."IdKatios" = "IDKATIOS"
       AND ("IDPROCESO" IS NULL OR EXISTS (SELECT 1 FROM "M3FPagoXProceso" x WHERE x."IdKatios" = f."IdKatios" AND x."IdFormaPago" = f."ID"
            AND x."IdProceso" = "IDPROCESO" AND x."SubEstado" IN ('*', coalesce(nullif("SUBESTADO", ''), '*')) AND x."IDUbicacion" IN ('*', coalesce("IDUBICACION", '*'))))
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "get_formas_pago_x_proceso"("IDKATIOS" varchar, "IDPROCESO" varchar DEFAULT NULL, "SUBESTADO" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "get_formas_pago_x_proceso_y_ubic"("IDKATIOS", "IDPROCESO", "SUBESTADO", '*') $$;

CREATE OR REPLACE FUNCTION "m3_getFormaPago"("IDKATIOS" varchar, "ID" bigint)
RETURNS text LANGUAGE sql STABLE AS $$ SELECT xmlelement(name "RESPUESTA", "M3XmlFormaPago"("IDKATIOS", "ID"::int))::text $$;

-- ============================================================ demo rows: the store of DEMO
-- Two locations, each with a hub; one price list; three products (coffee, a mug and a pack of
-- both); their stock; three payment forms and two shipping forms; the product classification.
INSERT INTO "M3Ubicaciones" ("IdKatios", "IDUbicacion", "Nombre", "TipoUbicacion", "TDocAdmin", "NDocAdmin", "JConfiguracion", "Estado", "DocumentoID",
    "APLUbicExternas", "CodPostal", "Direccion", "APLWeb", "XMLConfig") VALUES
    ('DEMO', '1', 'Tienda Centro', 1, 'CC', '1000000001', '{"BannerPromo":[{"id":"1","Imagen":"promo-cafe.jpg","Texto":"Cafe de altura al 2x1"}],"Carousel":[{"id":"1","Imagen":"tazas.jpg"},{"id":"2","Imagen":"cafe.jpg"}]}', 1, 'DEMO-CENTRO', false, '06000', 'Av. Juarez 10, Centro', true,
     '<CONFIG><IMPRESORA>TICKET</IMPRESORA><LISTA>1</LISTA></CONFIG>'),
    ('DEMO', '2', 'Tienda Norte', 1, 'CC', '1000000002', '{"BannerPromo":[{"id":"1","Imagen":"promo-taza.jpg","Texto":"Tazas a 65 el fin de semana"}],"Carousel":[{"id":"1","Imagen":"norte.jpg"}]}', 1, 'DEMO-NORTE', false, '64000', 'Av. Constitucion 200, Monterrey', true,
     '<CONFIG><IMPRESORA>TICKET</IMPRESORA><LISTA>1</LISTA></CONFIG>')
ON CONFLICT DO NOTHING;
INSERT INTO "M3Hubs" ("IdKatios", "IDUbicacion", "IdHub", "APLPropios", "Configuracion", "Tipo", "Estado", "Base") VALUES
    ('DEMO', '1', '1', '1', '{"IMPRESORA":"TICKET"}', 'HUB', 1, 500),
    ('DEMO', '2', '1', '1', '{"IMPRESORA":"TICKET","Procesos":{"OFF":[{"Proceso":"TicketVenta"}]}}', 'HUB', 1, 500)
ON CONFLICT DO NOTHING;
INSERT INTO "M3UbiAdicionales" ("IdKatios", "IDUbicacion", "Atributo", "Valor") VALUES
    ('DEMO', '1', 'COD_POSTALES', '06000,06010,06020'),
    ('DEMO', '2', 'COD_POSTALES', '64000,64010')
ON CONFLICT DO NOTHING;
INSERT INTO "M3UbiInventario" VALUES ('DEMO', '1', '1'), ('DEMO', '2', '2') ON CONFLICT DO NOTHING;
-- The general list at every location; Tienda Norte (2) also has its weekend outlet list.
INSERT INTO "M3ListaPrecios" VALUES ('DEMO', '1', 'Lista general', 1, 'GENERAL'), ('DEMO', '2', 'Lista outlet Norte', 2, 'NORTE') ON CONFLICT DO NOTHING;
INSERT INTO "M3ConfigLP" VALUES ('DEMO', '*', '1', NULL), ('DEMO', '2', '2', '{"DIAS":"SAB,DOM"}') ON CONFLICT DO NOTHING;
INSERT INTO "TVersionApl" VALUES ('DEMO', 'CUNAIMGS', 'http', '127.0.0.1:8080/Storage', '1') ON CONFLICT DO NOTHING;
INSERT INTO "M3SKPlantilla" VALUES
    ('DEMO', 'PRD', '1', 'Producto de la tienda', 6, 1, '{"CARACTERES":"6","SKP2":{"Data":[{"Cod":"250G","Desc":"250 gramos"},{"Cod":"350ML","Desc":"350 mililitros"}]},"SKP3":{"Data":{"Atri":"PRESENTACIONES"}}}'),
    ('DEMO', 'PAQ', '1', 'Paquete de productos', 6, 1, '{"CARACTERES":"6"}')
ON CONFLICT DO NOTHING;

INSERT INTO "M3PRDGRP" VALUES
    ('DEMO', 'CAFE', 'PRD', 'Cafe de altura', 'Finca Demo', 'Cafe tostado en grano', 'BEBIDAS', 4.5, true),
    ('DEMO', 'TAZA', 'PRD', 'Taza de ceramica', 'Demo Casa', 'Taza de 350 ml', 'ACCESORIOS', 4.0, true),
    ('DEMO', 'PAQCAFE', 'PAQ', 'Paquete cafe y taza', 'Finca Demo', 'Cafe de altura con su taza', 'BEBIDAS,ACCESORIOS', 5.0, true)
ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDGENERAL" VALUES
    ('DEMO', 'CAF250', '1', 'Cafe de altura 250 g', '4101', '4102', '6101', '<IMPUESTOS><IMPUESTO CodImpuesto="002" Porcentaje="0"/></IMPUESTOS>', 'CAFE', '250G', 'GRANO', NULL, NULL, 'PRD', 'Cafe de altura 250 g grano'),
    ('DEMO', 'TAZ350', '1', 'Taza de ceramica 350 ml', '4101', '4102', '6101', '<IMPUESTOS><IMPUESTO CodImpuesto="002" Porcentaje="16"/></IMPUESTOS>', 'TAZA', '350ML', 'BLANCA', NULL, NULL, 'PRD', 'Taza de ceramica 350 ml blanca'),
    ('DEMO', 'PAQ001', '1', 'Paquete cafe y taza', '4101', '4102', '6101', '<IMPUESTOS><IMPUESTO CodImpuesto="002" Porcentaje="16"/></IMPUESTOS>', 'PAQCAFE', 'UNICO', 'UNICO', NULL, NULL, 'PAQ', 'Paquete cafe de altura 250 g y taza')
ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDLISTA" VALUES
    ('DEMO', '1', 'CAF250', '1', 120.00, 110.00, NULL, NULL),
    ('DEMO', '1', 'TAZ350', '1', 80.00, NULL, NULL, NULL),
    ('DEMO', '1', 'PAQ001', '1', 180.00, NULL, NULL, NULL),
    ('DEMO', '2', 'TAZ350', '1', 65.00, NULL, NULL, NULL)
ON CONFLICT DO NOTHING;
INSERT INTO "M3PrcPresent" VALUES ('DEMO', '1', 'CAF250', '1', '6', 105.00, 24) ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDPACKDET" VALUES
    ('DEMO', 'PAQ001', '1', 'CAF250', '1', 1, 'FIJO', 'PAQCAFE', 1, 0),
    ('DEMO', 'PAQ001', '1', 'TAZ350', '1', 1, 'FIJO', 'PAQCAFE', 2, 0)
ON CONFLICT DO NOTHING;
INSERT INTO "M3CodsXPRD" ("IdKatios", "IdCodigo", "SKU", "Lote", "Valor", "Cantidad") VALUES
    ('DEMO', 'EAN', 'CAF250', '1', '7501000000011', '1'),
    ('DEMO', 'EAN', 'TAZ350', '1', '7501000000028', '1'),
    ('DEMO', 'EAN', 'PAQ001', '1', '7501000000035', '1')
ON CONFLICT DO NOTHING;
INSERT INTO "M3PGenAdicionales" VALUES
    ('DEMO', 'CAF250', '1', 'UNIDAD', 'PIEZA'), ('DEMO', 'TAZ350', '1', 'UNIDAD', 'PIEZA'), ('DEMO', 'PAQ001', '1', 'UNIDAD', 'PAQUETE')
ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDADICIONALES" VALUES
    ('DEMO', 'CAFE', 'CATEGORIA', 'BEBIDAS', 0, 0, 'PRD', now()),
    ('DEMO', 'TAZA', 'CATEGORIA', 'ACCESORIOS', 0, 0, 'PRD', now()),
    ('DEMO', 'PAQCAFE', 'CATEGORIA', 'BEBIDAS', 0, 0, 'PAQ', now()),
    ('DEMO', 'CAFE', 'PROVEEDOR', '900100200', 0, 0, 'PRD', now()),
    ('DEMO', 'TAZA', 'PROVEEDOR', '900100300', 0, 0, 'PRD', now()),
    ('DEMO', 'CAFE', 'APLINVENTARIO', '1', 0, 0, 'PRD', now()),
    ('DEMO', 'CAFE', 'PRESENTACIONES', '{"Data":[{"Cod":"GRANO","Desc":"Cafe en grano"},{"Cod":"MOLIDO","Desc":"Cafe molido"}]}', 0, 0, 'PRD', now())
ON CONFLICT DO NOTHING;
INSERT INTO "M3SaldosItemUb" ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto", "Valor") VALUES
    ('DEMO', '1', 'CAF250', '1', 'CANTIDAD', '40'), ('DEMO', '1', 'TAZ350', '1', 'CANTIDAD', '25'), ('DEMO', '1', 'PAQ001', '1', 'CANTIDAD', '10'),
    ('DEMO', '2', 'CAF250', '1', 'CANTIDAD', '15'), ('DEMO', '2', 'TAZ350', '1', 'CANTIDAD', '8'),
    ('DEMO', '1', 'CAF250', '1', 'COSTO', '70'), ('DEMO', '1', 'TAZ350', '1', 'COSTO', '35')
ON CONFLICT DO NOTHING;
-- FM reads its stock from Comerssia (M3GetCantidadBySKP1, stubs/Comerssia), by the reference of
-- family, SKP2 and SKP3; NIETO's rows are in db/019_Websites.sql beside its Katios row.
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('FM', 'FM', '900000007', 'sistema') ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDGRP" VALUES ('FM', 'FMCAM', 'PRD', 'Camisa basica', 'FM', NULL, NULL, 0, true) ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDGENERAL" VALUES ('FM', 'FMCAMAZM', '1', 'Camisa basica azul M', '4101', '4102', '6101', NULL, 'FMCAM', 'AZUL', 'M', NULL, NULL, 'PRD', NULL) ON CONFLICT DO NOTHING;
INSERT INTO "M3SaldosItemUb" ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto", "Valor") VALUES ('FM', '1', 'FMCAMAZM', '1', 'CANTIDAD', '3') ON CONFLICT DO NOTHING;
INSERT INTO "M3CLASIFICA" VALUES
    ('DEMO', 'TIENDA', 'BEBIDAS', 'Bebidas', 'CATEGORIA', 'ECOMMERCE'),
    ('DEMO', 'TIENDA', 'ACCESORIOS', 'Accesorios', 'CATEGORIA', 'ECOMMERCE')
ON CONFLICT DO NOTHING;
INSERT INTO "M3Multimedia" VALUES
    ('DEMO', 'CAFE', 'Imagenes/DEMO/CAFE', 'cafe-frente.jpg', 1), ('DEMO', 'CAFE', 'Imagenes/DEMO/CAFE', 'cafe-lado.jpg', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "M3FormasPago" VALUES
    ('DEMO', 1, 'Efectivo', '{"CAMBIO":"1"}', '{"TIPO":"EFECTIVO"}', '{"IdPagFe":"01","Descripcion":"Efectivo"}'),
    ('DEMO', 2, 'Tarjeta', '{"CAMBIO":"0"}', '{"TIPO":"TARJETA","PINPAD":"BBVA"}', '{"IdPagFe":"04","Descripcion":"Tarjeta de credito"}'),
    ('DEMO', 3, 'Pago en linea', '{"CAMBIO":"0"}', '{"TIPO":"ENLINEA","PASARELA":"MP"}', '{"IdPagFe":"03","Descripcion":"Transferencia electronica de fondos"}'),
    ('DEMO', 5, 'Liga de pago MIT', '{"CAMBIO":"0"}', '{"TIPO":"ENLINEA","PASARELA":"MIT"}', '{"IdPagFe":"04","Descripcion":"Tarjeta de credito"}'),
    ('DEMO', 13, 'Tarjeta en linea BBVA', '{"CAMBIO":"0"}', '{"TIPO":"ENLINEA","PASARELA":"BBVA"}', '{"IdPagFe":"04","Descripcion":"Tarjeta de credito"}')
ON CONFLICT DO NOTHING;
-- The online forms' gateways (their payment stand-ins answer unpaid: stubs/IMIT, stubs/IMP,
-- stubs/BbvaSdk; Mercado Pago's payment notices are read from stubs/MercadoPago).
INSERT INTO "M3FPInte" VALUES ('DEMO', 3, 'MERCADOPAGO', 'PAGOLINEA'), ('DEMO', 5, 'MIT', 'PAGOLINEA'), ('DEMO', 13, 'BBVA', 'PAGOLINEA')
ON CONFLICT DO NOTHING;
INSERT INTO "Integraciones" ("IdKatios", "IdConexion", "Conexion", "TRX", "TramaEntrada") VALUES
    ('DEMO', 'M3_MP', 'MERCADOPAGO', 'PAGOLINEA', '{"INTEGRACION":"MP","PublicKey":"TEST-pk-demo","AccessToken":"TEST-4829100000-DEMO","AppId":"482910","Moneda":"MXN",'
        '"Success":"http://127.0.0.1:8080/WebSites/pago/ok","Failure":"http://127.0.0.1:8080/WebSites/pago/error","Pending":"http://127.0.0.1:8080/WebSites/pago/pendiente"}'),
    ('DEMO', 'M3_MIT', 'MIT', 'PAGOLINEA', '{"INTEGRACION":"MIT","id_company":"DEMO","id_branch":"0001","user":"demo","pwd":"demo","moneda":"MXN","canal":"W",'
        '"omitir_notif_default":"1","promociones":"C","st_correo":"1","st_cr":"A"}'),
    ('DEMO', 'M3_BBVA', 'BBVA', 'PAGOLINEA', '{"INTEGRACION":"BBVA","ApiKey":"sk_demo_bbva","MerchantId":"mdemobbva","Produccion":"0","affiliation_bbva":"720931",'
        '"currency":"MXN","use_3d_secure":"true","RedirectUrl":"http://127.0.0.1:8080/WebSites/pago/bbva"}')
ON CONFLICT DO NOTHING;
INSERT INTO "M3FPagoXProceso" VALUES
    ('DEMO', 'TicketVenta', '*', '*', 1, 1), ('DEMO', 'TicketVenta', '*', '*', 2, 2), ('DEMO', 'TicketVenta', '*', '2', 3, 3), ('DEMO', 'TicketVenta', '*', '*', 5, 4), ('DEMO', 'TicketVenta', '*', '*', 13, 5),
    ('DEMO', 'PedidoWeb', '*', '*', 3, 1)
ON CONFLICT DO NOTHING;
INSERT INTO "M3FormasEnvio" VALUES
    ('DEMO', 1, 'Recoger en tienda', 0, NULL, '*', NULL, '{"TIPO":"PICKUP"}'),
    ('DEMO', 2, 'Envio a domicilio', 99, 500, '06000,06010,06020,64000,64010', 'ENVIO', '{"TIPO":"DOMICILIO"}')
ON CONFLICT DO NOTHING;
INSERT INTO "KatiosM3" VALUES ('DEMO', 'MAILRC', 'registro@demo.example') ON CONFLICT DO NOTHING;

-- ============================================================ procedures: the M3 engine
-- A process as M3P (M3Procesos' model): its header with the current state of its TProcesos row
-- as the state it changes from, where it is worked, its items, dynamics, payments, deliveries,
-- receptions and persons.
CREATE OR REPLACE FUNCTION "M3XmlProceso"(pk varchar, pidm3 varchar, pproceso varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3P", xmlattributes(p."IdM3" AS "IdM3", p."Fecha" AS "Fecha", p."TipoTercero" AS "TipoTercero", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
               p."Ubic1" AS "Ubic1", p."Ubic2" AS "Ubic2", p."ValorNeto" AS "ValorNeto", p."Valor" AS "Valor", p."ValOtraClasi" AS "ValOtraClasi",
               coalesce(p."IDDiario", '') AS "IDDiario", coalesce(p."IDDiarioCierre", '') AS "IDDiarioCierre",
               coalesce(t."SubEstado", '') AS "SubEstadoDes", coalesce(t."Estado", '') AS "EstadoDes", coalesce(t."SubEstado", '') AS "SubEstadoAnt",
               coalesce(t."Estado", '') AS "EstadoAnt", p."TMIdProceso" AS "TMIdProceso", p."IDHub" AS "IDHub", t."FechaHoraEstado" AS "FechaHoraEstado"),
           (SELECT xmlelement(name "M3FTrabajo", xmlattributes(f."IdHub" AS "IdHub", f."IdUbic" AS "IdUbic", f."IdHubPre" AS "IdHubPre", f."IdUbicPre" AS "IdUbicPre"))
              FROM "M3FTrabajo" f WHERE f."IdKatios" = pk AND f."IdM3" = p."IdM3" AND f."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "M3ENC", xmlattributes(e."IdProducto" AS "IdProducto", e."Lote" AS "Lote", e."ID" AS "ID", e."Nombre" AS "Nombre",
                      e."CodigoBarras" AS "CodigoBarras", coalesce(e."IdEnvio", 0) AS "IdEnvio", e."IdEncPadre" AS "IdEncPadre"),
                      (SELECT xmlagg(xmlelement(name "M3DET", xmlattributes(d."NombreConcepto" AS "NombreConcepto", d."Valor" AS "Valor")) ORDER BY d."NombreConcepto")
                         FROM "M3PDetalleItems" d WHERE d."IdKatios" = pk AND d."IdM3" = e."IdM3" AND d."TMIdProceso" = e."TMIdProceso" AND d."IdEnc" = e."ID"),
                      (SELECT xmlagg(xmlelement(name "M3PImpuestos", xmlattributes(i."Porcentaje" AS "Porcentaje", i."Valor" AS "Valor", i."CodImpuesto" AS "CodImpuesto", i."Base" AS "Base")))
                         FROM "M3PImpuestos" i WHERE i."IdKatios" = pk AND i."IdM3" = e."IdM3" AND i."TMIdProceso" = e."TMIdProceso" AND i."IdProducto" = e."IdProducto" AND i."ID" = e."ID"))
                  ORDER BY e."ID")
              FROM "M3PEncItems" e WHERE e."IdKatios" = pk AND e."IdM3" = p."IdM3" AND e."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "lM3PDinamicas", xmlattributes(d."Valor" AS "Valor", d."Nombre" AS "Nombre")) ORDER BY d."Nombre")
              FROM "M3PDinamicas" d WHERE d."IdKatios" = pk AND d."IdM3" = p."IdM3" AND d."TMIdProceso" IN (p."TMIdProceso", '*')),
           (SELECT xmlagg(xmlelement(name "lM3PEncFP", xmlattributes(f."Valor" AS "Valor", f."Descripcion" AS "Descripcion", f."Estado" AS "Estado", f."IdTipoPago" AS "IdTipoPago",
                      f."ID" AS "ID", f."ValCambio" AS "ValCambio", f."ValOtraClasi" AS "ValOtraClasi")) ORDER BY f."ID")
              FROM "M3PEncFP" f WHERE f."IdKatios" = pk AND f."IdM3" = p."IdM3" AND f."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "M3PEnvios", xmlattributes(v."IdEnvio" AS "IdEnvio", v."IdFormaEnvio" AS "IdFormaEnvio", v."NombreFEnvio" AS "NombreFEnvio",
                      v."Direccion" AS "Direccion", v."Pais" AS "Pais", v."Ciudad" AS "Ciudad")) ORDER BY v."IdEnvio")
              FROM "M3PEnvios" v WHERE v."IdKatios" = pk AND v."IdM3" = p."IdM3" AND v."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "M3PRecepcion", xmlattributes(r."IdRecepcion" AS "IdRecepcion", r."IdEnc" AS "IdEnc", r."Cantidad" AS "Cantidad", r."Fecha" AS "Fecha", r."Estado" AS "Estado")) ORDER BY r."IdRecepcion")
              FROM "M3PRECEPCION" r WHERE r."IdKatios" = pk AND r."IdM3" = p."IdM3" AND r."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "M3PerXProceso", xmlattributes(x."TipoPersona" AS "TipoPersona", x."Tdoc" AS "Tdoc", x."Ndoc" AS "Ndoc", x."Nombre" AS "Nombre")) ORDER BY x."TipoPersona")
              FROM "M3PerXProceso" x WHERE x."IdKatios" = pk AND x."IdM3" = p."IdM3" AND x."TMIdProceso" = p."TMIdProceso"),
           (SELECT xmlagg(xmlelement(name "M3OtClasificaciones", xmlattributes(o."ID" AS "ID", o."IdProducto" AS "IdProducto", o."Valor" AS "Valor", o."Nombre" AS "Nombre", o."Cantidad" AS "Cantidad")) ORDER BY o."ID")
              FROM "M3OtClasificaciones" o WHERE o."IdKatios" = pk AND o."IdM3" = p."IdM3" AND o."TMIdProceso" = p."TMIdProceso"))
      FROM "M3Procesos" p
      LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = pk AND p."IdM3" = pidm3 AND p."TMIdProceso" = pproceso
$$;

-- The process type '*' is any: the latest process of the IdM3.
CREATE OR REPLACE FUNCTION "GET_PROCESOSM3BYID"("iIdLorrinix" varchar, "iIdM3" varchar, "iIDProceso" varchar, "APLPagosPD" boolean DEFAULT false)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text FROM "M3Procesos" p
     WHERE p."IdKatios" = "iIdLorrinix" AND p."IdM3" = "iIdM3" AND "iIDProceso" IN ('*', p."TMIdProceso") ORDER BY p."Fecha" DESC LIMIT 1
$$;

-- Whether the process already exists: how many processes of that type hold the IdM3 ("0": none).
CREATE OR REPLACE FUNCTION "validarExistenciaProceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDM3" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", count(*))::text FROM "TProcesos" t
     WHERE t."IDKatios" = "IDKATIOS" AND t."IDProceso" = "IDPROCESO" AND t."Ctivo" = "IDM3"
$$;

-- The process header, created or brought up to date; answers the location it is at.
CREATE OR REPLACE FUNCTION "ADDM3PROCESOS"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iFecha" date, "iTipoTercero" integer, "iTDoc" varchar,
    "iNDoc" varchar, "iUbic1" numeric, "iUbic2" numeric, "iValorNeto" numeric, "iValor" numeric, "iIDDiario" numeric, "iIDhub" numeric, "iValOtraClasi" numeric DEFAULT 0)
RETURNS text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF coalesce("iIdM3", '') = '' THEN RAISE EXCEPTION 'El proceso no tiene IdM3'; END IF;
    INSERT INTO "M3Procesos" ("IdKatios", "IdM3", "TMIdProceso", "Fecha", "TipoTercero", "TDoc", "NDoc", "Ubic1", "Ubic2", "ValorNeto", "Valor", "IDDiario", "IDHub", "ValOtraClasi")
    VALUES ("iIdLorrinix", "iIdM3", "iTMIdProceso", coalesce("iFecha", localtimestamp), coalesce("iTipoTercero", 0), "iTDoc", "iNDoc", coalesce("iUbic1", 0), coalesce("iUbic2", 0),
            coalesce("iValorNeto", 0), coalesce("iValor", 0), "iIDDiario"::text, coalesce("iIDhub", 0), coalesce("iValOtraClasi", 0))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso") DO UPDATE SET "TipoTercero" = EXCLUDED."TipoTercero", "TDoc" = EXCLUDED."TDoc", "NDoc" = EXCLUDED."NDoc",
        "Ubic2" = EXCLUDED."Ubic2", "ValorNeto" = EXCLUDED."ValorNeto", "Valor" = EXCLUDED."Valor", "ValOtraClasi" = EXCLUDED."ValOtraClasi";
    RETURN (SELECT xmlelement(name "RESPUESTA", p."Ubic1")::text FROM "M3Procesos" p WHERE p."IdKatios" = "iIdLorrinix" AND p."IdM3" = "iIdM3" AND p."TMIdProceso" = "iTMIdProceso");
END $$;

CREATE OR REPLACE FUNCTION "ADDM3PENCITEMS"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iIdProducto" varchar, "iID" numeric, "iLote" varchar,
    "iNombre" varchar, "iCodigoBarras" varchar, "iIDENVIO" varchar DEFAULT NULL, "iIdEncPadre" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PEncItems" ("IdKatios", "IdM3", "TMIdProceso", "ID", "IdProducto", "Lote", "Nombre", "CodigoBarras", "IdEnvio", "IdEncPadre")
    VALUES ($1, $2, $3, $5, $4, $6, $7, $8, coalesce(nullif($9, '')::numeric, 0), coalesce($10, 0))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "ID") DO UPDATE SET "IdProducto" = EXCLUDED."IdProducto", "Lote" = EXCLUDED."Lote", "Nombre" = EXCLUDED."Nombre",
        "CodigoBarras" = EXCLUDED."CodigoBarras", "IdEnvio" = EXCLUDED."IdEnvio", "IdEncPadre" = EXCLUDED."IdEncPadre"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "delM3PEncItems"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iIdProducto" varchar, "iID" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    DELETE FROM "M3PDetalleItems" WHERE "IdKatios" = $1 AND "IdM3" = $2 AND "TMIdProceso" = $3 AND "IdEnc" = $5
       AND EXISTS (SELECT 1 FROM "M3PEncItems" e WHERE e."IdKatios" = $1 AND e."IdM3" = $2 AND e."TMIdProceso" = $3 AND e."ID" = $5 AND e."IdProducto" = $4);
    DELETE FROM "M3PEncItems" WHERE "IdKatios" = $1 AND "IdM3" = $2 AND "TMIdProceso" = $3 AND "IdProducto" = $4 AND "ID" = $5
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "ADDM3PDETITEMS"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iIdProducto" varchar, "iID" varchar, "iLote" varchar,
    "iNombreConcepto" varchar, "iValor" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PDetalleItems" ("IdKatios", "IdM3", "TMIdProceso", "IdEnc", "NombreConcepto", "Valor") VALUES ($1, $2, $3, $5::numeric, $7, $8)
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "IdEnc", "NombreConcepto") DO UPDATE SET "Valor" = EXCLUDED."Valor"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3AU_PImpuestos"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iIdProducto" varchar, "iID" varchar, "iLote" varchar,
    "iCodImpuesto" varchar, "iValor" numeric, "iPorcentaje" numeric, "iBase" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PImpuestos" VALUES ("iIdLorrinix", "iIdM3", "iTMIdProceso", "iIdProducto", "iID"::numeric, "iLote", "iCodImpuesto", coalesce("iValor", 0), coalesce("iPorcentaje", 0), coalesce("iBase", 0))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "IdProducto", "ID", "CodImpuesto") DO UPDATE SET "Valor" = EXCLUDED."Valor", "Porcentaje" = EXCLUDED."Porcentaje", "Base" = EXCLUDED."Base"
    RETURNING NULL::text
$$;

-- The item's taxes from its product's tax settings (CTBLDIMPPRD: IMPUESTOS/IMPUESTO CodImpuesto,
-- Porcentaje; only the tax named when one is), over the item's value: VALOR, else CANTIDAD x PRECIO.
CREATE OR REPLACE FUNCTION "VerificarImpuestos"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iIdProducto" varchar, "iID" varchar, "iLote" varchar,
    "iCodImpuesto" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE base numeric; imp xml;
BEGIN
    SELECT coalesce(max(CASE WHEN d."NombreConcepto" = 'VALOR' THEN d."Valor" END)::numeric,
                    max(CASE WHEN d."NombreConcepto" = 'CANTIDAD' THEN d."Valor" END)::numeric * max(CASE WHEN d."NombreConcepto" = 'PRECIO' THEN d."Valor" END)::numeric, 0)
      INTO base FROM "M3PDetalleItems" d
     WHERE d."IdKatios" = "iIdLorrinix" AND d."IdM3" = "iIdM3" AND d."TMIdProceso" = "iTMIdProceso" AND d."IdEnc" = "iID"::numeric;
    FOR imp IN SELECT unnest(xpath('/IMPUESTOS/IMPUESTO', g."CTBLDIMPPRD"::xml)) FROM "M3PRDGENERAL" g
                WHERE g."IdKatios" = "iIdLorrinix" AND g."SKU" = "iIdProducto" AND g."CTBLDIMPPRD" LIKE '<IMPUESTOS%' LIMIT 50 LOOP
        CONTINUE WHEN "iCodImpuesto" IS NOT NULL AND (xpath('/*/@CodImpuesto', imp))[1]::text <> "iCodImpuesto";
        PERFORM "M3AU_PImpuestos"("iIdLorrinix", "iIdM3", "iTMIdProceso", "iIdProducto", "iID", "iLote", (xpath('/*/@CodImpuesto', imp))[1]::text,
            round(base * (xpath('/*/@Porcentaje', imp))[1]::text::numeric / 100, 2), (xpath('/*/@Porcentaje', imp))[1]::text::numeric, base);
    END LOOP;
END $$;

CREATE OR REPLACE FUNCTION "M3_AUPERXPROCESO"("iIdLorrinix" varchar, "iIdM3" varchar, "iTMIdProceso" varchar, "iTipoPersona" varchar, "iTdoc" varchar, "iNdoc" varchar, "iNombre" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PerXProceso" VALUES ("iIdLorrinix", "iIdM3", "iTMIdProceso", "iTipoPersona", "iTdoc", "iNdoc", "iNombre")
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "TipoPersona") DO UPDATE SET "Tdoc" = EXCLUDED."Tdoc", "Ndoc" = EXCLUDED."Ndoc", "Nombre" = EXCLUDED."Nombre"
    RETURNING NULL::text
$$;

-- A payment of the process; its type must be one of the company's payment forms.
CREATE OR REPLACE FUNCTION "M3_AUFPAGO"("iIdKatios" varchar, "iIdM3" varchar, "Estado" varchar, "iIdTipoPago" integer, "iID" numeric, "iTMIdProceso" varchar,
    "iDescripcion" varchar, "iValor" numeric, "iValCambio" numeric DEFAULT 0, "iValOtraClasi" numeric DEFAULT 0)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3FormasPago" f WHERE f."IdKatios" = "iIdKatios" AND f."ID" = "iIdTipoPago") THEN
        RAISE EXCEPTION 'La forma de pago % no existe', "iIdTipoPago";
    END IF;
    INSERT INTO "M3PEncFP" ("IdKatios", "IdM3", "TMIdProceso", "ID", "IdTipoPago", "Descripcion", "Valor", "ValCambio", "ValOtraClasi", "Estado")
    VALUES ("iIdKatios", "iIdM3", "iTMIdProceso", "iID", "iIdTipoPago", "iDescripcion", coalesce("iValor", 0), coalesce("iValCambio", 0), coalesce("iValOtraClasi", 0), "M3_AUFPAGO"."Estado")
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "ID") DO UPDATE SET "IdTipoPago" = EXCLUDED."IdTipoPago", "Descripcion" = EXCLUDED."Descripcion",
        "Valor" = EXCLUDED."Valor", "ValCambio" = EXCLUDED."ValCambio", "ValOtraClasi" = EXCLUDED."ValOtraClasi", "Estado" = EXCLUDED."Estado";
END $$;

CREATE OR REPLACE FUNCTION "M3_AUFENVIO"("IIdLorrinix" varchar, "iIdM3" varchar, "IdEnvio" numeric, "IdFormaEnvio" numeric, "NombreFEnvio" varchar, "Direccion" varchar,
    "Pais" varchar, "Ciudad" varchar, "IdProceso" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PEnvios" ("IdKatios", "IdM3", "TMIdProceso", "IdEnvio", "IdFormaEnvio", "NombreFEnvio", "Direccion", "Pais", "Ciudad")
    VALUES ($1, $2, $9, $3, $4, $5, $6, $7, $8)
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "IdEnvio") DO UPDATE SET "IdFormaEnvio" = EXCLUDED."IdFormaEnvio", "NombreFEnvio" = EXCLUDED."NombreFEnvio",
        "Direccion" = EXCLUDED."Direccion", "Pais" = EXCLUDED."Pais", "Ciudad" = EXCLUDED."Ciudad", "Estado" = 'ACTIVO'
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_AUM3PRecepcion"("IDKATIOS" varchar, "IdM3" varchar, "IdRecepcion" numeric, "IdEnc" numeric, "TMIdProceso" varchar, "Cantidad" numeric, "Fecha" timestamp)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PRECEPCION" ("IdKatios", "IdM3", "TMIdProceso", "IdRecepcion", "IdEnc", "Cantidad", "Fecha") VALUES ($1, $2, $5, $3, $4, coalesce($6, 0), coalesce($7, localtimestamp))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "IdRecepcion") DO UPDATE SET "IdEnc" = EXCLUDED."IdEnc", "Cantidad" = EXCLUDED."Cantidad", "Fecha" = EXCLUDED."Fecha", "Estado" = 'ACTIVO'
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_AURegistroTrx"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ID" numeric, "Actividad" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PRegistroTrx" VALUES ($1, $2, $3, $4, $5) ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "ID") DO UPDATE SET "Actividad" = EXCLUDED."Actividad"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_AUM3PDinamByActividad"("IdKatios" varchar, "IdDinamica" varchar, "IdM3" varchar, "IDActividad" numeric, "TMIdProceso" varchar,
    "Actividad" varchar, "Valor" varchar, "Nombre" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3PDinamByActividad" VALUES ($1, $3, $5, $6, $4, $2, $8, $7)
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "Actividad", "IDActividad", "IdDinamica") DO UPDATE SET "Nombre" = EXCLUDED."Nombre", "Valor" = EXCLUDED."Valor"
    RETURNING NULL::text
$$;

-- Where the process is now worked; the change is kept in its history.
CREATE OR REPLACE FUNCTION "M3AUFlujoTrabajo"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "IDUBICACION" numeric, "IDHUB" numeric, "IDUBICACIONPRE" numeric,
    "IDHUBPRE" numeric, "IDDIARIO" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3FTrabajo" VALUES ($1, $2, $3, coalesce($4, 0), coalesce($5, 0), coalesce($6, -1), coalesce($7, -1), $8::text, localtimestamp)
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso") DO UPDATE SET "IdUbic" = EXCLUDED."IdUbic", "IdHub" = EXCLUDED."IdHub", "IdUbicPre" = EXCLUDED."IdUbicPre",
        "IdHubPre" = EXCLUDED."IdHubPre", "IDDiario" = EXCLUDED."IDDiario", "Fecha" = EXCLUDED."Fecha";
    INSERT INTO "M3FTrabajoDet" ("IdKatios", "IdM3", "TMIdProceso", "IdUbic", "IdHub", "IdUbicPre", "IdHubPre", "IDDiario") VALUES ($1, $2, $3, $4, $5, $6, $7, $8::text)
    RETURNING NULL::text
$$;

-- The postings an action makes (M3TrxSaldos' model).
CREATE OR REPLACE FUNCTION "SP_GETM3TrxProcesamiento"("iIdLorrinix" varchar, "iTMAccion" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3TrxSaldos", xmlattributes(t."Concepto" AS "Concepto", t."Tabla" AS "Tabla", t."Accion" AS "Accion", t."TMAccion" AS "TMAccion",
               t."Valor" AS "Valor", t."Id" AS "Id"))::text, '' ORDER BY t."Id")
      FROM "M3TrxProcesamiento" t WHERE t."IdKatios" = "iIdLorrinix" AND t."TMAccion" = "iTMAccion"
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "SP_M3ADDENCITEMS"("iIdLorrinix" varchar, "iIdEncabezado" numeric, "iIdDiario" numeric, "iValor" numeric, "iReferencia" varchar,
    "iIdEntidad" varchar, "iIdProceso" varchar, "iIdM3" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3_EncItems" VALUES ($1, $3, $2, coalesce($4, 0), $5, $6, $7, $8)
    ON CONFLICT ("IdKatios", "IdDiario", "IdEncabezado") DO UPDATE SET "Valor" = EXCLUDED."Valor", "Referencia" = EXCLUDED."Referencia", "IdEntidad" = EXCLUDED."IdEntidad"
    RETURNING NULL::text
$$;

-- Applies one posting line to its balance: M3SIU_<concept> on the item's stock at the location
-- ('+' adds the debit, '-' takes the credit, ACT sets the debit).
CREATE OR REPLACE FUNCTION "UPDATE_M3SALDOS_M3SaldosItemUb"("iIdLorrinix" varchar, "iNombreConcepto" varchar, "iDebito" varchar, "iCredito" varchar, "iAccion" varchar,
    "iUbicacion" varchar, "iItem" varchar, "iLote" varchar, "iIdProceso" varchar DEFAULT NULL, "iIdM3" varchar DEFAULT NULL, "iTMAccion" varchar DEFAULT NULL, "iIdTrxSaldos" integer DEFAULT 0)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE concepto text := substr("iNombreConcepto", 7); mov numeric;
BEGIN
    IF "iNombreConcepto" NOT LIKE 'M3SIU\_%' OR coalesce("iItem", '') = '' THEN RETURN; END IF;
    mov := CASE trim("iAccion") WHEN '+' THEN coalesce(nullif("iDebito", ''), '0')::numeric WHEN '-' THEN -coalesce(nullif("iCredito", ''), '0')::numeric ELSE NULL END;
    INSERT INTO "M3SaldosItemUb" ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto", "Valor")
    VALUES ("iIdLorrinix", "iUbicacion", "iItem", coalesce(nullif("iLote", ''), '1'), concepto, coalesce(mov, coalesce(nullif("iDebito", ''), '0')::numeric)::text)
    ON CONFLICT ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto") DO UPDATE
        SET "Valor" = CASE WHEN mov IS NULL THEN EXCLUDED."Valor" ELSE ("M3SaldosItemUb"."Valor"::numeric + mov)::text END;
END $$;

-- The same for every line of a JSON array of posting lines (M3_ProcDetalle).
CREATE OR REPLACE FUNCTION "UPDATE_M3SALDOS_M3SaldosItemUbV2"("iIdLorrinix" varchar, "detItems" text, "iUbicacion" varchar, "iItem" varchar, "iLote" varchar,
    "iIdProceso" varchar DEFAULT NULL, "iIdM3" varchar DEFAULT NULL, "iTMAccion" varchar DEFAULT NULL, "iIdTrxSaldos" integer DEFAULT 0)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT "UPDATE_M3SALDOS_M3SaldosItemUb"($1, d->>'NombreConcepto', d->>'Debito', d->>'Credito', d->>'Accion', $3, $4, $5, $6, $7, d->>'TMAccion', (d->>'IdTrxSaldos')::int)
      FROM jsonb_array_elements($2::jsonb) d;
    SELECT NULL::text WHERE false
$$;

-- The lines of a posting header; the item and location are the header's.
CREATE OR REPLACE FUNCTION "SP_M3ADDDETALLEITEMS"("iIdLorrinix" varchar, "iIdDiario" numeric, "iIdEncabezado" numeric, "iIdDetalle" numeric, "iNombreConcepto" varchar,
    "iValor" varchar, "iDebito" varchar, "iCredito" varchar, "iMemo" varchar, "iAccion" varchar, "iUbicacion" varchar, "iItem" varchar, "iLote" varchar,
    "iIdProceso" varchar, "iIdM3" varchar, "iTMAccion" varchar, "iIdTrxSaldos" integer DEFAULT 0)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3_Detalle" VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17)
    ON CONFLICT ("IdKatios", "IdDiario", "IdEncabezado", "IdDetalle") DO UPDATE SET "NombreConcepto" = EXCLUDED."NombreConcepto", "Valor" = EXCLUDED."Valor",
        "Debito" = EXCLUDED."Debito", "Credito" = EXCLUDED."Credito", "Memo" = EXCLUDED."Memo", "Accion" = EXCLUDED."Accion"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "SP_M3ADDDETALLEITEMSV2"("iIdLorrinix" varchar, "iIdDiario" numeric, "iIdEncabezado" numeric, "detItems" text)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3_Detalle"
    SELECT $1, $2, $3, (d->>'IdDetalle')::numeric, d->>'NombreConcepto', d->>'Valor', d->>'Debito', d->>'Credito', d->>'Memo', d->>'Accion',
           f."IdUbic"::text, e."IdEntidad", NULL, e."IdProceso", e."IdM3", d->>'TMAccion', (d->>'IdTrxSaldos')::int
      FROM jsonb_array_elements($4::jsonb) d
      JOIN "M3_EncItems" e ON e."IdKatios" = $1 AND e."IdDiario" = $2 AND e."IdEncabezado" = $3
      LEFT JOIN "M3FTrabajo" f ON f."IdKatios" = $1 AND f."IdM3" = e."IdM3" AND f."TMIdProceso" = e."IdProceso"
    ON CONFLICT ("IdKatios", "IdDiario", "IdEncabezado", "IdDetalle") DO UPDATE SET "NombreConcepto" = EXCLUDED."NombreConcepto", "Valor" = EXCLUDED."Valor",
        "Debito" = EXCLUDED."Debito", "Credito" = EXCLUDED."Credito", "Memo" = EXCLUDED."Memo", "Accion" = EXCLUDED."Accion"
    RETURNING NULL::text
$$;

-- A posting on an account balance (M3SXC_<account>) of the process's customer; iIdDetalle is the
-- line's number, or the line itself as JSON.
CREATE OR REPLACE FUNCTION "UPDATE_M3SALDOS_M3SaldosXCuenta"("iIdLorrinix" varchar, "iIdDiario" numeric, "iIdEncabezado" numeric, "iIdDetalle" text,
    "iNombreConcepto" varchar DEFAULT NULL, "iDebito" varchar DEFAULT NULL, "iCredito" varchar DEFAULT NULL, "iAccion" varchar DEFAULT NULL,
    "iIdProceso" varchar DEFAULT NULL, "iIdM3" varchar DEFAULT NULL, "iTMAccion" varchar DEFAULT NULL, "iIdTrxSaldos" integer DEFAULT 0)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE j jsonb; cuenta text; mov numeric; p record;
BEGIN
    IF "iIdDetalle" LIKE '{%' THEN
        j := "iIdDetalle"::jsonb;
        "iNombreConcepto" := j->>'NombreConcepto'; "iDebito" := j->>'Debito'; "iCredito" := j->>'Credito'; "iAccion" := j->>'Accion';
    END IF;
    IF "iNombreConcepto" NOT LIKE 'M3SXC\_%' THEN RETURN; END IF;
    cuenta := substr("iNombreConcepto", 7);
    SELECT m."TDoc", m."NDoc" INTO p FROM "M3Procesos" m WHERE m."IdKatios" = "iIdLorrinix" AND m."IdM3" = "iIdM3" AND m."TMIdProceso" = "iIdProceso";
    IF p."NDoc" IS NULL THEN RETURN; END IF;
    mov := CASE trim("iAccion") WHEN '+' THEN coalesce(nullif("iDebito", ''), '0')::numeric WHEN '-' THEN -coalesce(nullif("iCredito", ''), '0')::numeric ELSE NULL END;
    INSERT INTO "M3SaldosXCuenta" ("IdKatios", "Documento", "TDoc", "NDoc", "NomCuenta", "ValCuenta")
    VALUES ("iIdLorrinix", p."NDoc", p."TDoc", p."NDoc", cuenta, coalesce(mov, coalesce(nullif("iDebito", ''), '0')::numeric))
    ON CONFLICT ("IdKatios", "Documento", "NomCuenta") DO UPDATE
        SET "ValCuenta" = CASE WHEN mov IS NULL THEN EXCLUDED."ValCuenta" ELSE "M3SaldosXCuenta"."ValCuenta" + mov END, "Fecha" = now();
END $$;

-- WE8Generales' RNDiario.auDiarioAdicionales: sets one attribute of a journal entry.
CREATE OR REPLACE FUNCTION "auDiarioAdicionales"("IDKATIOS" varchar, "IDDIARIO" varchar, "ATRIBUTO" varchar, "VALOR" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "DiarioAdicionales" VALUES ($1, $2, $3, $4) ON CONFLICT ("IdKatios", "IdDiario", "Atributo") DO UPDATE SET "Valor" = EXCLUDED."Valor"
    RETURNING NULL::text
$$;

-- Moves a transaction's counter one on (the engine's retry after a taken number).
CREATE OR REPLACE PROCEDURE "AumentarCtivoM3"("IdLorrinix" varchar, "IdTrx" varchar, "Ubic" varchar DEFAULT NULL, "Hub" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "TRX" t SET "Ctivo" = t."Ctivo" + 1 WHERE t."IdKatios" = "IdLorrinix" AND t."IdTrx" = "AumentarCtivoM3"."IdTrx";
    IF NOT FOUND THEN RAISE EXCEPTION 'La transaccion % no existe', "IdTrx"; END IF;
END $$;

-- The demo store's sale ticket (TicketVenta): sold (items registered and taken from stock), paid,
-- delivered; each change posts its journal transaction.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES
    ('DEMO', '3001', 'Venta de mostrador M3', 4, 'PROCESO'), ('DEMO', '3002', 'Pago de venta M3', 4, 'PROCESO'), ('DEMO', '3003', 'Entrega de venta M3', 4, 'PROCESO'),
    ('DEMO', '3020', 'Movimiento de monedero M3', 4, 'PROCESO'), ('DEMO', '3021', 'Bono de devolucion M3', 4, 'PROCESO'), ('DEMO', '3022', 'Saldo aleatorio M3', 4, 'PROCESO'), ('DEMO', '3023', 'Generacion de cupones M3', 4, 'PROCESO'),
    ('DEMO', '3030', 'Apertura de ubicacion M3', 4, 'PROCESO'), ('DEMO', '3031', 'Cierre de ubicacion M3', 4, 'PROCESO'), ('DEMO', '3032', 'Apertura de caja M3', 4, 'PROCESO'), ('DEMO', '3033', 'Cierre de caja M3', 4, 'PROCESO'), ('DEMO', '3034', 'Ajuste de negativos al cierre M3', 4, 'PROCESO'), ('DEMO', '3035', 'Pedido en linea M3', 4, 'PROCESO')
ON CONFLICT DO NOTHING;
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'TicketVenta', '', '', 'Activo', 'Venta', 'PROCESO', 'VEN_REG', '3001'),
    ('DEMO', 'TicketVenta', 'Activo', 'Venta', 'Activo', 'Pagado', 'PROCESO', 'PAG', '3002'),
    ('DEMO', 'TicketVenta', 'Activo', 'Pagado', 'Cerrado', 'Entregado', 'PROCESO', 'ENV', '3003'),
    -- Paid online: the gateway's link (PAGONLINE) leaves the payment pending (PD) in Espera; the
    -- gateway's notice moves it to Entrega (approved) or Pago (refused, to pay again).
    ('DEMO', 'TicketVenta', 'Activo', 'Venta', 'Activo', 'Espera', 'PROCESO', 'PAGONLINE', '3002'),
    ('DEMO', 'TicketVenta', 'Activo', 'Espera', 'Activo', 'Entrega', 'PROCESO', 'PAG', '3002'),
    ('DEMO', 'TicketVenta', 'Activo', 'Espera', 'Activo', 'Pago', 'PROCESO', 'PAG', '3002')
ON CONFLICT DO NOTHING;
-- Its tills record the sale ticket offline (ConfigOffline): sold, paid and delivered when they reconnect.
INSERT INTO "M3GENERALES" ("IdLorrinix", "Nombre", "Trxs", "TrxsPPal", "ConfigOffline") VALUES
    ('DEMO', 'DEFAULT', '<TRXS/>', '<TRXPPAL><TRX TRX="TicketVenta" IDTRX="3001" APLFE="1"/><TRX TRX="RETRANSM" IDTRX="3001"/><TRX TRX="MONEDERO" IDTRX="3020"/><TRX TRX="GEN_BONO_DEVOLUCION" IDTRX="3021"/><TRX TRX="GEN_SXC_ALEATORIO" IDTRX="3022"/><TRX TRX="GEN_CUPON" IDTRX="3023"/><TRX TRX="AUBIC" IDTRX="3030"/><TRX TRX="CUBIC" IDTRX="3031"/><TRX TRX="AHUB" IDTRX="3032"/><TRX TRX="CHUB" IDTRX="3033"/><TRX TRX="AjusteCierre" IDTRX="3034"/><TRX TRX="PedidoWeb" IDTRX="3035"/>' ||
     '<TRX TRX="DevolucionTicket" IDTRX="3004" APLNC="1"/><TRX TRX="M3AGRP" IDTRX="3012"/><TRX TRX="Gen Factura Electronica" IDTRX="3010"/><TRX TRX="Gen NotaCredito Electronica" IDTRX="3011"/></TRXPPAL>',
     '{"M3Procesos":{"IDProceso":"TicketVenta","Estados":[' ||
     '{"EstOrigen":"","SubEstOrigen":"","EstDestino":"Activo","SubEstDestino":"Venta"},' ||
     '{"EstOrigen":"Activo","SubEstOrigen":"Venta","EstDestino":"Activo","SubEstDestino":"Pagado"},' ||
     '{"EstOrigen":"Activo","SubEstOrigen":"Pagado","EstDestino":"Cerrado","SubEstDestino":"Entregado"}]}}')
ON CONFLICT DO NOTHING;
INSERT INTO "M3TrxProcesamiento" VALUES
    ('DEMO', 1, 'VEN_REG', 'CANTIDAD', 'M3SALDOSITEMUB', '-', '@CANTIDAD')
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: the processes as queried
-- A process summary row (REGISTRO) with its current state.
CREATE OR REPLACE FUNCTION "M3XmlRegistro"(pk varchar, pidm3 varchar, pproceso varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "REGISTRO", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "IdProceso", p."Fecha" AS "Fecha", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
               p."Ubic1" AS "Ubicacion", p."IDHub" AS "Hub", p."ValorNeto" AS "ValorNeto", p."IDDiario" AS "IDDiario", p."IDDiarioCierre" AS "IDDiarioCierre",
               t."Estado" AS "Estado", t."SubEstado" AS "SubEstado", t."EstadoGeneral" AS "EstadoGeneral"))
      FROM "M3Procesos" p LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = pk AND p."IdM3" = pidm3 AND p."TMIdProceso" = pproceso
$$;

-- The processes of a type still in course (GET_INFOREGISTROENPROCESO) and all of them (GET_INFOREGISTROS).
CREATE OR REPLACE FUNCTION "GET_INFOREGISTROENPROCESO"("IDKATIOS" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlRegistro"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."Fecha", p."IdM3")
      FROM "M3Procesos" p JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" AND coalesce(t."EstadoGeneral", '') <> 'TERMINADO'
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "GET_INFOREGISTROS"("IDKATIOS" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlRegistro"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."Fecha", p."IdM3")
      FROM "M3Procesos" p WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO"
    HAVING count(*) > 0
$$;

-- The processes of a type (in a state, when given) as a JSON array.
CREATE OR REPLACE FUNCTION "sf_getM3Procesos"("IDKATIOS" varchar, "IDPROCESO" varchar, "ESTADO" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdM3', p."IdM3", 'IdProceso', p."TMIdProceso", 'Fecha', p."Fecha", 'TDoc', p."TDoc", 'NDoc', p."NDoc", 'Ubicacion', p."Ubic1",
               'Hub', p."IDHub", 'ValorNeto', p."ValorNeto", 'Estado', t."Estado", 'SubEstado', t."SubEstado") ORDER BY p."Fecha", p."IdM3")::text
      FROM "M3Procesos" p LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" AND ("ESTADO" IS NULL OR t."Estado" = "ESTADO")
    HAVING count(*) > 0
$$;

-- The loan processes: the processes of a type grouped by the loan their IdPrestamo dynamic names.
CREATE OR REPLACE FUNCTION "M3_GETPROCESOBYPRSTMS"("IDKATIOS" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "PRESTAMO", xmlattributes(x.v AS "IdPrestamo"), x.m)::text, '' ORDER BY x.v)
      FROM (SELECT d."Valor" v, xmlagg("M3XmlRegistro"(p."IdKatios", p."IdM3", p."TMIdProceso") ORDER BY p."Fecha") m
              FROM "M3Procesos" p JOIN "M3PDinamicas" d ON d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = 'IdPrestamo'
             WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" GROUP BY d."Valor") x
    HAVING count(*) > 0
$$;

-- The items of a process with their concepts.
CREATE OR REPLACE FUNCTION "m3_detalleProcesoByProceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDM3" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(x::text, '') FROM unnest(xpath('/M3P/M3ENC', "M3XmlProceso"("IDKATIOS", "IDM3", "IDPROCESO"))) x HAVING count(*) > 0
$$;

-- The products a process holds, as the catalogue answers them (M3PGL), and one of them by SKU.
CREATE OR REPLACE FUNCTION "getPrdsGeneralFromM3Proceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDM3" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg("M3XmlPGL"(e."IdKatios", g."SKU", g."Lote", '-1') ORDER BY e."ID")
        FROM "M3PEncItems" e JOIN "M3PRDGENERAL" g ON g."IdKatios" = e."IdKatios" AND g."SKU" = e."IdProducto" AND g."Lote" = coalesce(e."Lote", '1')
       WHERE e."IdKatios" = "IDKATIOS" AND e."IdM3" = "IDM3" AND e."TMIdProceso" = "IDPROCESO"))::text
$$;

-- The balance postings of a process (M3_ProcEncItems with their M3_ProcDetalle lines), by item.
CREATE OR REPLACE FUNCTION "getDetalleBySKUFromM3Proceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDM3" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "M3_ProcEncItems", xmlattributes(e."IdEncabezado" AS "IdEncabezado", e."IdDiario" AS "IdDiario",
               e."Valor" AS "Valor", e."Referencia" AS "Referencia", e."IdEntidad" AS "IdEntidad", e."IdM3" AS "IdM3", e."IdProceso" AS "IdProceso"),
               (SELECT xmlagg(xmlelement(name "M3_ProcDetalle", xmlattributes(d."IdDetalle" AS "IdDetalle", d."NombreConcepto" AS "NombreConcepto", d."Valor" AS "Valor",
                      d."Debito" AS "Debito", d."Credito" AS "Credito", d."Memo" AS "Memo", d."Accion" AS "Accion", d."TMAccion" AS "TMAccion", d."IdTrxSaldos" AS "IdTrxSaldos")) ORDER BY d."IdDetalle")
                  FROM "M3_Detalle" d WHERE d."IdKatios" = e."IdKatios" AND d."IdDiario" = e."IdDiario" AND d."IdEncabezado" = e."IdEncabezado"))
           ORDER BY e."IdEntidad", e."IdDiario", e."IdEncabezado")
        FROM "M3_EncItems" e WHERE e."IdKatios" = "IDKATIOS" AND e."IdM3" = "IDM3" AND e."IdProceso" = "IDPROCESO"))::text
$$;

-- Processes as M3P documents: by dates, by journal entry (its own or its closing one), resumed from
-- another, by person, by closing entries.
CREATE OR REPLACE FUNCTION "SP_GetProcesosM3ByFechas"("IdLorrinix" varchar, "FechaI" varchar, "FechaS" varchar, "IDProceso" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."Fecha", p."IdM3")
      FROM "M3Procesos" p WHERE p."IdKatios" = "IdLorrinix" AND coalesce("IDProceso", '*') IN ('*', '', p."TMIdProceso")
       AND p."Fecha" >= "FechaI"::timestamp AND p."Fecha" < "FechaS"::date + 1
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3_GETPROCESOSM3BYIDDIARIO"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND "IDDIARIO" IN (p."IDDiario", p."IDDiarioCierre") LIMIT 1
$$;

CREATE OR REPLACE FUNCTION "M3GET_PROCESOSM3BYDIARIOCIERRE"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."IdM3") FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND p."IDDiarioCierre" = ANY (string_to_array(replace("IDDIARIO", ' ', ''), ','))
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3GET_PROCESOSM3BYPERSONA"("iIdLorrinix" varchar, "tdoc" varchar, "ndoc" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."Fecha", p."IdM3") FROM "M3Procesos" p
     WHERE p."IdKatios" = "iIdLorrinix" AND ((p."TDoc" = "tdoc" AND p."NDoc" = "ndoc")
        OR EXISTS (SELECT 1 FROM "M3PerXProceso" x WHERE x."IdKatios" = p."IdKatios" AND x."IdM3" = p."IdM3" AND x."TMIdProceso" = p."TMIdProceso" AND x."Tdoc" = "tdoc" AND x."Ndoc" = "ndoc"))
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "getIdM3ByIdM3Retomado"("IDKATIOS" varchar, "IDM3RETOMADO" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT d."IdM3" FROM "M3PDinamicas" d WHERE d."IdKatios" = "IDKATIOS" AND d."Nombre" = 'IdM3Retomado' AND d."Valor" = "IDM3RETOMADO" LIMIT 1))::text
$$;

-- The processes of a journal entry and of the entries that follow it (IdSeguimiento).
CREATE OR REPLACE FUNCTION "M3BusquedaByIdDiario"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlRegistro"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."IdM3") FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND (p."IDDiario" = "IDDIARIO" OR p."IDDiarioCierre" = "IDDIARIO"
        OR p."IDDiario" IN (SELECT d."IdDiario"::text FROM "Diario" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdSeguimiento" = "IDDIARIO"))
    HAVING count(*) > 0
$$;

-- How many processes of each type there are in each state.
CREATE OR REPLACE FUNCTION "M3Get_ProcesosPorCantidad"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "TP", xmlattributes(x."TMIdProceso" AS "IdProceso", x."Estado" AS "Estado", x."SubEstado" AS "SubEstado", x.n AS "Cantidad", x.v AS "Valor"))::text, ''
               ORDER BY x."TMIdProceso", x."Estado", x."SubEstado")
      FROM (SELECT p."TMIdProceso", t."Estado", t."SubEstado", count(*) n, sum(p."ValorNeto") v FROM "M3Procesos" p
              LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
             WHERE p."IdKatios" = "IDKATIOS" GROUP BY 1, 2, 3) x
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "m3_get_data_capt_dinam"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDSUBPROCESO" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3DinXP", xmlattributes(d."IdProceso" AS "IdProceso", d."IdSubProceso" AS "IdSubProceso", d."IdDinamica" AS "IdDinamica",
               d."TipoDinam" AS "TipoDinam", d."Titulo" AS "Titulo", d."EstructuraDestino" AS "EstructuraDestino", d."VDefault" AS "VDefault", d."Requerido" AS "Requerido"))::text, '' ORDER BY d."IdDinamica")
      FROM "M3DinXProcesos" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdProceso" = "IDPROCESO" AND coalesce("IDSUBPROCESO", '') IN ('', d."IdSubProceso")
    HAVING count(*) > 0
$$;

-- ============================================================ procedures: closings
-- The processes of a closing type (IDPROCESO) of a day at a location ('-1': every location).
CREATE OR REPLACE FUNCTION "ADMIN_GETCIERRECAJA"("IDKATIOS" varchar, "IDUBIC" varchar, "IDPROCESO" varchar, "FECHA" date)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "CIERRE", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "IdProceso", p."Ubic1" AS "Ubicacion", p."IDHub" AS "Hub",
               p."Fecha" AS "Fecha", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", p."ValorNeto" AS "ValorNeto", t."Estado" AS "Estado", t."SubEstado" AS "SubEstado"))::text, ''
               ORDER BY p."Ubic1", p."IDHub", p."Fecha")
      FROM "M3Procesos" p LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" AND p."Fecha"::date = "FECHA" AND coalesce("IDUBIC", '-1') IN ('-1', p."Ubic1"::text)
    HAVING count(*) > 0
$$;

-- The payments taken at a location and hub between two dates, by payment form: how many, how much
-- and the change given; USUARIO (when given) the cashier whose journal entries they are.
CREATE OR REPLACE FUNCTION "M3_TOTALESCIERRECAJA"("IDKATIOS" varchar, "UBICACION" varchar, "HUB" varchar, "USUARIO" varchar, "FECHAI" timestamp, "FECHAF" timestamp)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "TOTAL", xmlattributes(x."IdTipoPago" AS "IdFormaPago", x."Nombre" AS "FormaPago", x.n AS "Cantidad", x.v AS "Valor", x.c AS "Cambio"))::text, ''
               ORDER BY x."IdTipoPago")
      FROM (SELECT f."IdTipoPago", fp."Nombre", count(*) n, sum(f."Valor"::numeric) v, sum(f."ValCambio") c
              FROM "M3PEncFP" f JOIN "M3Procesos" p ON p."IdKatios" = f."IdKatios" AND p."IdM3" = f."IdM3" AND p."TMIdProceso" = f."TMIdProceso"
              LEFT JOIN "M3FormasPago" fp ON fp."IdKatios" = f."IdKatios" AND fp."ID" = f."IdTipoPago"
             WHERE f."IdKatios" = "IDKATIOS" AND coalesce(f."Estado", '') <> 'REVERSADO' AND p."Ubic1"::text = "UBICACION" AND coalesce("HUB", '') IN ('', '-1', p."IDHub"::text)
               AND p."Fecha" >= "FECHAI" AND p."Fecha" <= "FECHAF"
               AND (coalesce("USUARIO", '') IN ('', '-1') OR EXISTS (SELECT 1 FROM "Diario" d WHERE d."IdKatios" = p."IdKatios" AND d."IdDiario"::text = p."IDDiario" AND d."NDoc" = "USUARIO"))
             GROUP BY 1, 2) x
    HAVING count(*) > 0
$$;

-- The day of a location: its processes by type and state (operational closing) and its takings by
-- hub and payment form, as JSON.
CREATE OR REPLACE FUNCTION "M3_TOTALESCIERREOPERATIVO"("IDKATIOS" varchar, "UBICACION" varchar, "FECHA" date)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdProceso', x."TMIdProceso", 'Estado', x."Estado", 'SubEstado', x."SubEstado", 'Cantidad', x.n, 'Valor', x.v)
               ORDER BY x."TMIdProceso", x."Estado", x."SubEstado")::text
      FROM (SELECT p."TMIdProceso", t."Estado", t."SubEstado", count(*) n, sum(p."ValorNeto") v FROM "M3Procesos" p
              LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
             WHERE p."IdKatios" = "IDKATIOS" AND p."Ubic1"::text = "UBICACION" AND p."Fecha"::date = "FECHA" GROUP BY 1, 2, 3) x
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3_TOTALESCIERREXHUB"("IDKATIOS" varchar, "UBICACION" varchar, "FECHA" date)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('Hub', x."IDHub", 'IdFormaPago', x."IdTipoPago", 'FormaPago', x."Nombre", 'Cantidad', x.n, 'Valor', x.v, 'Cambio', x.c)
               ORDER BY x."IDHub", x."IdTipoPago")::text
      FROM (SELECT p."IDHub", f."IdTipoPago", fp."Nombre", count(*) n, sum(f."Valor"::numeric) v, sum(f."ValCambio") c
              FROM "M3PEncFP" f JOIN "M3Procesos" p ON p."IdKatios" = f."IdKatios" AND p."IdM3" = f."IdM3" AND p."TMIdProceso" = f."TMIdProceso"
              LEFT JOIN "M3FormasPago" fp ON fp."IdKatios" = f."IdKatios" AND fp."ID" = f."IdTipoPago"
             WHERE f."IdKatios" = "IDKATIOS" AND coalesce(f."Estado", '') <> 'REVERSADO' AND p."Ubic1"::text = "UBICACION" AND p."Fecha"::date = "FECHA" GROUP BY 1, 2, 3) x
    HAVING count(*) > 0
$$;

-- ============================================================ procedures: reversal
-- A journal entry and, nested under it, the entries that follow it (IdSeguimiento), as DIARIO.
CREATE OR REPLACE FUNCTION "M3XmlDiario"(pk varchar, pid bigint)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DIARIO", xmlattributes(d."IdDiario" AS "IdDiario", d."IdTrx" AS "IdTrx", coalesce(d."Dato1", '') AS "Dato1", coalesce(d."Ctivo", 0) AS "Ctivo",
               coalesce(d."KAsociada", '') AS "KAsociada", d."Valor" AS "Valor", d."FechaEfectiva" AS "FechaEfectiva", d."THerencia" AS "THerencia",
               d."IdSeguimiento" AS "IdSeguimiento", d."Observacion" AS "IdM3", d."TipoTrx" AS "TipoTRX"),
           (SELECT xmlagg("M3XmlDiario"(pk, h."IdDiario") ORDER BY h."IdDiario") FROM "Diario" h
             WHERE h."IdKatios" = pk AND h."IdSeguimiento" = pid::text AND h."IdDiario" <> pid AND h."TipoTrx" IS DISTINCT FROM 'RV'))
      FROM "Diario" d WHERE d."IdKatios" = pk AND d."IdDiario" = pid
$$;

CREATE OR REPLACE FUNCTION "M3_GETDIARIOSBYIDDIARIO"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT x::text FROM "M3XmlDiario"("IDKATIOS", "IDDIARIO"::bigint) x
     WHERE x IS NOT NULL AND NOT EXISTS (SELECT 1 FROM "Diario" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdDiario" = "IDDIARIO"::bigint AND d."TipoTrx" = 'RV')
$$;

-- The entry a child entry of a process follows (its parent), when it has one.
CREATE OR REPLACE FUNCTION "getIdDiarioPapaByProcesoHijo"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "IdSeguimiento", d."IdSeguimiento") FROM "Diario" d
        WHERE d."IdKatios" = "IDKATIOS" AND d."IdDiario" = "IDDIARIO"::bigint AND d."THerencia" = 'H'
          AND EXISTS (SELECT 1 FROM "M3Procesos" p WHERE p."IdKatios" = d."IdKatios" AND p."IDDiario" = d."IdSeguimiento")))::text
$$;

-- The balance postings of one journal entry.
CREATE OR REPLACE FUNCTION "M3_GETPROCESAMIENTOM3"("iIdLorrinix" varchar, "iIdDiario" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3_ProcEncItems", xmlattributes(e."IdEncabezado" AS "IdEncabezado", e."IdDiario" AS "IdDiario", e."Valor" AS "Valor",
               e."Referencia" AS "Referencia", e."IdEntidad" AS "IdEntidad", e."IdM3" AS "IdM3", e."IdProceso" AS "IdProceso"),
               (SELECT xmlagg(xmlelement(name "M3_ProcDetalle", xmlattributes(d."IdDetalle" AS "IdDetalle", d."NombreConcepto" AS "NombreConcepto", d."Valor" AS "Valor",
                      d."Debito" AS "Debito", d."Credito" AS "Credito", coalesce(d."Memo", '') AS "Memo", d."Accion" AS "Accion", d."TMAccion" AS "TMAccion",
                      d."IdTrxSaldos" AS "IdTrxSaldos")) ORDER BY d."IdDetalle")
                  FROM "M3_Detalle" d WHERE d."IdKatios" = e."IdKatios" AND d."IdDiario" = e."IdDiario" AND d."IdEncabezado" = e."IdEncabezado"))::text, '' ORDER BY e."IdEncabezado")
      FROM "M3_EncItems" e WHERE e."IdKatios" = "iIdLorrinix" AND e."IdDiario"::text = "iIdDiario"
    HAVING count(*) > 0
$$;

-- Where the process was worked by the change of a journal entry.
CREATE OR REPLACE FUNCTION "M3_GETFTRABAJODETALLE"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "IDDIARIO" numeric)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3FTrabajoDet", xmlattributes(f."IdUbic" AS "IdUbic", f."IdHub" AS "IdHub", f."IdUbicPre" AS "IdUbicPre", f."IdHubPre" AS "IdHubPre", f."IDDiario" AS "IDDiario"))::text
      FROM "M3FTrabajoDet" f WHERE f."IdKatios" = "IDKATIOS" AND f."IdM3" = "IDM3" AND f."TMIdProceso" = "IDPROCESO" AND f."IDDiario" = "IDDIARIO"::text
     ORDER BY f."Id" DESC LIMIT 1
$$;

-- Takes the process back to the state it had before the entry's change (a process reversed from
-- its creation ends REVERSADO); the history keeps the reversing entry.
CREATE OR REPLACE FUNCTION "M3_RVTPROCESO"("IDKATIOS" varchar, "IDDIARIO" numeric, "IDM3" varchar, "IDPROCESO" varchar, "IDDIARIORV" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE h record;
BEGIN
    SELECT * INTO h FROM "TDetalleProcesos" d WHERE d."IDKatios" = "IDKATIOS" AND d."IDProceso" = "IDPROCESO" AND d."CTivo" = "IDM3" AND d."IDDiario" = "IDDIARIO"::text
     ORDER BY d."Id" DESC LIMIT 1;
    IF NOT FOUND THEN RETURN; END IF;
    UPDATE "TProcesos" t SET "Estado" = coalesce(nullif(h."EstadoPre", ''), t."Estado"), "SubEstado" = coalesce(nullif(h."SubEstadoPre", ''), t."SubEstado"),
           "EstadoGeneral" = CASE WHEN coalesce(h."EstadoPre", '') = '' THEN 'REVERSADO' ELSE 'PROCESO' END, "FechaHoraEstado" = localtimestamp
     WHERE t."IDKatios" = "IDKATIOS" AND t."IDProceso" = "IDPROCESO" AND t."Ctivo" = "IDM3";
    INSERT INTO "TDetalleProcesos" ("IDKatios", "IDProceso", "CTivo", "CodCtivo", "Estado", "SubEstado", "EstadoPre", "SubEstadoPre", "FechaHoraIni", "IDDiario")
    VALUES ("IDKATIOS", "IDPROCESO", "IDM3", h."CodCtivo", coalesce(nullif(h."EstadoPre", ''), 'REVERSADO'), coalesce(nullif(h."SubEstadoPre", ''), 'REVERSADO'),
            h."Estado", h."SubEstado", localtimestamp, "IDDIARIORV");
END $$;

CREATE OR REPLACE FUNCTION "M3ReversarPago"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "IDPAGO" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "M3PEncFP" SET "Estado" = 'REVERSADO' WHERE "IdKatios" = $1 AND "IdM3" = $2 AND "TMIdProceso" = $3 AND "ID" = $4 RETURNING NULL::text
$$;
CREATE OR REPLACE FUNCTION "M3ReversarEnvio"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "IDENVIO" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "M3PEnvios" SET "Estado" = 'REVERSADO' WHERE "IdKatios" = $1 AND "IdM3" = $2 AND "TMIdProceso" = $3 AND "IdEnvio" = $4 RETURNING NULL::text
$$;
CREATE OR REPLACE FUNCTION "M3ReversarRecepcion"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "IDRECEPCION" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "M3PRECEPCION" SET "Estado" = 'REVERSADO' WHERE "IdKatios" = $1 AND "IdM3" = $2 AND "TMIdProceso" = $3 AND "IdRecepcion" = $4 RETURNING NULL::text
$$;

-- ============================================================ procedures: inventory queries
-- How many of each pack of a family can be made at a location from its items' stock.
CREATE OR REPLACE FUNCTION "M3_GETINVENTARIOBYPACK"("iIdLorrinix" varchar, "IdUbicacion" varchar, "SKP1" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "PACK", xmlattributes(x."SKU" AS "SKU", x."NOMBRE1" AS "NOMBRE", $2 AS "Ubicacion", x.n AS "Disponible"))::text, '' ORDER BY x."SKU")
      FROM (SELECT g."SKU", g."NOMBRE1", min(floor(coalesce((SELECT sum(s."Valor"::numeric) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = d."IdKatios" AND s."Item" = d."SKUHIJO"
                       AND s."Lote" = d."LOTEHIJO" AND s."Concepto" = 'CANTIDAD' AND s."Ubicacion" = $2), 0) / d."Cantidad")) n
              FROM "M3PRDGENERAL" g JOIN "M3PRDPACKDET" d ON d."IdKatios" = g."IdKatios" AND d."SKU" = g."SKU" AND d."Lote" = g."Lote"
             WHERE g."IdKatios" = $1 AND g."SKP1" = $3 GROUP BY 1, 2) x
    HAVING count(*) > 0
$$;

-- The balances of a SKU at every location.
CREATE OR REPLACE FUNCTION "M3_GETINVENTARIOBYSKU"("iIdLorrinix" varchar, "SKU" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "INVENTARIO", xmlattributes(s."Ubicacion" AS "Ubicacion", u."Nombre" AS "NombreUbicacion", s."Item" AS "SKU", s."Lote" AS "Lote",
               s."Concepto" AS "Concepto", s."Valor" AS "Valor"))::text, '' ORDER BY s."Ubicacion", s."Concepto")
      FROM "M3SaldosItemUb" s LEFT JOIN "M3Ubicaciones" u ON u."IdKatios" = s."IdKatios" AND u."IDUbicacion" = s."Ubicacion"
     WHERE s."IdKatios" = $1 AND s."Item" = $2
    HAVING count(*) > 0
$$;

-- One concept of every item at a location.
CREATE OR REPLACE FUNCTION "M3_GETConceptoFromSIU"("iIdLorrinix" varchar, "Ubicacion" varchar, "Concepto" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "SIU", xmlattributes(s."Item" AS "SKU", s."Lote" AS "Lote", g."NOMBRE1" AS "Nombre", s."Valor" AS "Valor"))::text, '' ORDER BY s."Item")
      FROM "M3SaldosItemUb" s LEFT JOIN "M3PRDGENERAL" g ON g."IdKatios" = s."IdKatios" AND g."SKU" = s."Item" AND g."Lote" = s."Lote"
     WHERE s."IdKatios" = $1 AND s."Ubicacion" = $2 AND s."Concepto" = $3
    HAVING count(*) > 0
$$;

-- Sets one concept of an item at a location.
CREATE OR REPLACE FUNCTION "M3_actualizarConceptoSIU"("iIdLorrinix" varchar, "sku" varchar, "ubicacion" varchar, "concepto" varchar, "valor" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3PRDGENERAL" g WHERE g."IdKatios" = "iIdLorrinix" AND g."SKU" = "sku") THEN
        RAISE EXCEPTION 'El producto % no existe', "sku";
    END IF;
    PERFORM "M3_AUM3SaldosItemUb"("iIdLorrinix", "ubicacion", "sku", '1', "concepto", "valor");
END $$;

-- The descriptions of a family's SKP codes: from its type's template (DEFSKU's entry for the SKP)
-- or, when the template names an attribute, from that family attribute (VALOR).
CREATE OR REPLACE FUNCTION "getDescripcionSKPs"("IDKATIOS" varchar, "SKP1" varchar, "SKPTOFIND" varchar, "FROMADICIONALES" boolean DEFAULT false, "ADICATRIBUTO" varchar DEFAULT NULL)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlattributes(CASE WHEN "FROMADICIONALES"
               THEN (SELECT json_build_object('VALOR', a."Valor"::json)::text FROM "M3PRDADICIONALES" a WHERE a."IdKatios" = $1 AND a."SKP1" = $2 AND a."Atributo" = $5 LIMIT 1)
               ELSE (SELECT (t."DEFSKU"::jsonb -> $3)::text FROM "M3PRDGRP" p JOIN "M3SKPlantilla" t ON t."IdKatios" = p."IdKatios" AND t."SKUID" = p."Tipo" AND t."Plantilla" = '1'
                      WHERE p."IdKatios" = $1 AND p."SKP1" = $2) END AS "DATA"))::text
$$;

-- ============================================================ procedures: consecutives
-- A transaction's counter at a location and hub, as (CodCtivo, Ctivo): the one the hub keeps
-- offline when it has one, else the transaction's own; pAumentar takes the next number.
CREATE OR REPLACE FUNCTION "M3_SPObtenerCtivo"("IdKatios" varchar, "IdTrx" varchar, "Ubicacion" varchar, "Hub" varchar, "Aumentar" integer DEFAULT 0)
RETURNS TABLE("CodCtivo" integer, "Ctivo" bigint) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF "Aumentar" = 1 THEN RETURN QUERY SELECT * FROM "SPObtenerCtivo"("IdKatios", "IdTrx"); RETURN; END IF;
    RETURN QUERY SELECT t."CodCtivo", coalesce((SELECT d."Valor"::bigint FROM "DetalleCtivosXFondo" d WHERE d."IdKatios" = t."IdKatios" AND d."CodCtivo" = t."CodCtivo"::text
                          AND d."IdUbicacion" = "Ubicacion" AND d."IdHub" = "Hub"), t."Ctivo")
      FROM "TRX" t WHERE t."IdKatios" = "M3_SPObtenerCtivo"."IdKatios" AND t."IdTrx" = "M3_SPObtenerCtivo"."IdTrx";
END $$;

-- The highest counter a transaction has posted at a location and hub.
CREATE OR REPLACE FUNCTION "Get_MaxCtivoByTRX_Ubic_Hub"("IDKATIOS" varchar, "IDHUB" varchar, "UBICACION" varchar, "IDTRX" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce(max(d."Ctivo"), 0)::text FROM "Diario" d
     WHERE d."IdKatios" = $1 AND d."IdTrx" = $4
       AND EXISTS (SELECT 1 FROM "DiarioAdicionales" u WHERE u."IdKatios" = d."IdKatios" AND u."IdDiario" = d."IdDiario"::text AND u."Atributo" = 'UBICACION' AND u."Valor" = $3)
       AND EXISTS (SELECT 1 FROM "DiarioAdicionales" h WHERE h."IdKatios" = d."IdKatios" AND h."IdDiario" = d."IdDiario"::text AND h."Atributo" = 'HUB' AND h."Valor" = $2)
$$;

-- ============================================================ procedures: promotions, activities, store validations
CREATE OR REPLACE FUNCTION "M3_GetPromocionesMaestro"("IdLorrinix" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "M3ENCPROMO", xmlattributes(e."IdPromocion" AS "IdPromocion", e."Nombre" AS "Nombre", e."Tipo" AS "Tipo",
               e."Tipo2" AS "Tipo2", e."Vigencia" AS "Vigencia", e."Inicio" AS "Inicio", e."Estado" AS "Estado", e."JAdicionales" AS "JAdicionales", e."EsAplCupon" AS "EsAplCupon"),
               (SELECT xmlagg(xmlelement(name "M3CONDIAGRUPACION", xmlattributes(g."IdPromocion" AS "IdPromocion", g."IdAgrupacion" AS "IdAgrupacion",
                      g."IdCondiciones" AS "IdCondiciones", g."Operador" AS "Operador"),
                      (SELECT xmlagg(xmlelement(name "M3CONDIPROMO", xmlattributes(c."IdPromocion" AS "IdPromocion", c."IdCondicion" AS "IdCondicion", c."Concepto" AS "Concepto",
                             c."Valor" AS "Valor", c."JAdicionales" AS "JAdicionales"),
                             (SELECT xmlagg(xmlelement(name "M3DETCONDIPROMO", xmlattributes(d."IdPromocion" AS "IdPromocion", d."IdCondicion" AS "IdCondicion",
                                    d."Concepto" AS "Concepto", d."Valor" AS "Valor", d."JAdicionales" AS "JAdicionales")) ORDER BY d."Concepto")
                                FROM "M3DETCONDIPROMO" d WHERE d."IdKatios" = c."IdKatios" AND d."IdPromocion" = c."IdPromocion" AND d."IdCondicion" = c."IdCondicion")) ORDER BY c."IdCondicion")
                         FROM "M3CONDIPROMO" c WHERE c."IdKatios" = g."IdKatios" AND c."IdPromocion" = g."IdPromocion"
                          AND c."IdCondicion"::text = ANY (string_to_array(replace(g."IdCondiciones", ' ', ''), ',')))) ORDER BY g."IdAgrupacion")
                  FROM "M3CONDIAGRUPACION" g WHERE g."IdKatios" = e."IdKatios" AND g."IdPromocion" = e."IdPromocion")) ORDER BY e."IdPromocion")
        FROM "M3ENCPROMO" e WHERE e."IdKatios" = $1 AND e."Estado" AND localtimestamp BETWEEN coalesce(e."Inicio", '-infinity') AND coalesce(e."Vigencia", 'infinity')))::text
$$;

-- RNM3Maestro.addPromocion's steps, each inside the caller's transaction: insert or update the header,
-- a group of conditions, a condition and its detail; m3_auDetCondiPromo (addDetCondiPromo) one detail.
CREATE OR REPLACE FUNCTION "M3_ADDM3ENCPROMO"("IDKATIOS" varchar, "IDPROMOCION" integer, "NOMBRE" varchar, "TIPO" varchar, "TIPO2" varchar, "VIGENCIA" timestamp,
    "ESTADO" boolean, "JADICIONALES" text, "INICIO" timestamp, "ESAPLCUPON" boolean)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3ENCPROMO" VALUES ($1, $2, $3, $4, $5, $9, $6, coalesce($7, true), $8, coalesce($10, false))
    ON CONFLICT ("IdKatios", "IdPromocion") DO UPDATE SET "Nombre" = EXCLUDED."Nombre", "Tipo" = EXCLUDED."Tipo", "Tipo2" = EXCLUDED."Tipo2", "Inicio" = EXCLUDED."Inicio",
        "Vigencia" = EXCLUDED."Vigencia", "Estado" = EXCLUDED."Estado", "JAdicionales" = EXCLUDED."JAdicionales", "EsAplCupon" = EXCLUDED."EsAplCupon"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_ADDM3CONDIAGRUPACION"("IDKATIOS" varchar, "IDPROMOCION" integer, "IDAGRUPACION" integer, "CONDIONES" text, "OPERADO" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3CONDIAGRUPACION" VALUES ($1, $2, $3, $4, $5)
    ON CONFLICT ("IdKatios", "IdPromocion", "IdAgrupacion") DO UPDATE SET "IdCondiciones" = EXCLUDED."IdCondiciones", "Operador" = EXCLUDED."Operador"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_ADDM3CONDIPROMO"("IDKATIOS" varchar, "IDPROMOCION" integer, "IDCONDICION" integer, "CONCEPTO" text, "VALOR" varchar, "JADICIONALES" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3CONDIPROMO" VALUES ($1, $2, $3, $4, $5, $6)
    ON CONFLICT ("IdKatios", "IdPromocion", "IdCondicion") DO UPDATE SET "Concepto" = EXCLUDED."Concepto", "Valor" = EXCLUDED."Valor", "JAdicionales" = EXCLUDED."JAdicionales"
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_ADDM3DETCONDIPROMO"("IDKATIOS" varchar, "IDPROMOCION" integer, "IDCONDICION" integer, "CONCEPTO" text, "VALOR" varchar, "JADICIONALES" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3CONDIPROMO" c WHERE c."IdKatios" = $1 AND c."IdPromocion" = $2 AND c."IdCondicion" = $3) THEN
        RAISE EXCEPTION 'La condicion % de la promocion % no existe', $3, $2;
    END IF;
    INSERT INTO "M3DETCONDIPROMO" VALUES ($1, $2, $3, $4, $5, $6)
    ON CONFLICT ("IdKatios", "IdPromocion", "IdCondicion", "Concepto") DO UPDATE SET "Valor" = EXCLUDED."Valor", "JAdicionales" = EXCLUDED."JAdicionales";
END $$;

CREATE OR REPLACE FUNCTION "m3_auDetCondiPromo"("ID_LORRINIX" varchar, "ID_PROMOCION" integer, "ID_CONDICION" integer, "CONCEPTO" varchar, "VALOR" varchar, "JADICIONALES" varchar)
RETURNS SETOF text LANGUAGE sql AS $$ SELECT "M3_ADDM3DETCONDIPROMO"($1, $2, $3, $4, $5, $6) $$;

-- RNM3Maestro.addParametros: a value of a parameter group; the caller names no company, so it is
-- the application's own (TECFINANZAS, as TblParametros reads them), at the group's next level.
CREATE OR REPLACE FUNCTION "M3_ADDTBLPARAMETROS"("GRUPO" varchar, "DESCRIPCION" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "TBLParametros" ("IdKatios", "Grupo", "Nivel", "Descripcion", "Valor")
    SELECT 'TECFINANZAS', $1, (coalesce(max(CASE WHEN t."Nivel" ~ '^[0-9]+$' THEN t."Nivel"::int END), 0) + 1)::text, $2, $2
      FROM "TBLParametros" t WHERE t."IdKatios" = 'TECFINANZAS' AND t."Grupo" = $1
    RETURNING NULL::text
$$;

-- The process types of an activity, and the dynamic fields an activity (and process) asks for.
CREATE OR REPLACE FUNCTION "get_TiposProceso"("IDKATIOS" varchar, "ACTIVIDAD" varchar DEFAULT 'Ventas')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "TIPOPROCESO", xmlattributes(a."IdActividad" AS "IdActividad", a."Actividad" AS "Actividad", a."IdProceso" AS "IdProceso",
               a."Nombre" AS "Nombre", a."Orden" AS "Orden"))::text, '' ORDER BY a."Orden", a."IdProceso")
      FROM "M3TActividadesProcesos" a WHERE a."IdLorrinix" = $1 AND a."Actividad" = $2
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3GetDinByActividad"("IDKATIOS" varchar, "ACTIVIDAD" varchar, "idactividad" varchar DEFAULT NULL, "IDPROCESO" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "M3DinByActividad", xmlattributes(d."IDActividad" AS "IDActividad", d."Actividad" AS "Actividad", d."IDDinamica" AS "IDDinamica",
               d."TipoDinamica" AS "TipoDinamica", d."Nombre" AS "Nombre", d."Configuracion" AS "Configuracion", d."Requerido" AS "Requerido", d."VDefault" AS "VDefault"))::text, ''
               ORDER BY d."IDDinamica")
      FROM "M3DinByActividad" d WHERE d."IdKatios" = $1 AND d."Actividad" = $2 AND coalesce($3, '') IN ('', d."IDActividad"::text) AND d."IdProceso" IN ('*', coalesce($4, '*'))
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "M3GetAllDinByActividad"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(x, '' ORDER BY a) FROM (SELECT DISTINCT d."Actividad" a, "M3GetDinByActividad"($1, d."Actividad") x FROM "M3DinByActividad" d WHERE d."IdKatios" = $1) t
    HAVING count(*) > 0
$$;

-- The processes of some types (a comma list) still in course at a location.
CREATE OR REPLACE FUNCTION "get_ProcesosAbiertos"("IDKATIOS" varchar, "IDUBICACION" varchar, "IDPROCESOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlRegistro"(p."IdKatios", p."IdM3", p."TMIdProceso")::text, '' ORDER BY p."Fecha", p."IdM3")
      FROM "M3Procesos" p JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = $1 AND p."Ubic1"::text = $2 AND p."TMIdProceso" = ANY (string_to_array(replace($3, ' ', ''), ','))
       AND coalesce(t."EstadoGeneral", '') NOT IN ('TERMINADO', 'REVERSADO')
    HAVING count(*) > 0
$$;

-- The customer data a process is invoiced with: its billing data by RFC and the process's amount.
CREATE OR REPLACE FUNCTION "get_InfoPersona_Proceso"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "VALOR_NETO" numeric, "RFC" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PERSONA", xmlattributes(f."RFC" AS "RFC", f."RazonSocial" AS "RazonSocial", f."RegFiscal" AS "RegFiscal", f."CodPostal" AS "CodPostal",
               p."IdM3" AS "IdM3", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", coalesce(p."ValorNeto", $4) AS "ValorNeto"))::text
      FROM "M3DatosFacturacion" f LEFT JOIN "M3Procesos" p ON p."IdKatios" = f."IdKatios" AND p."IdM3" = $2 AND p."TMIdProceso" = $3
     WHERE f."IdKatios" = $1 AND f."RFC" = $5
$$;

-- Whether a family's supplier attribute (ADICIONAL) is the supplier given: 1, or 0.
CREATE OR REPLACE FUNCTION "validarPrdsMismoProveedor"("IDKATIOS" varchar, "SKP1" varchar, "ADICIONAL" varchar, "NDOCPROVEEDOR" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", CASE WHEN EXISTS (SELECT 1 FROM "M3PRDADICIONALES" a JOIN "M3PRDGENERAL" g ON g."IdKatios" = a."IdKatios" AND g."SKP1" = a."SKP1"
        WHERE a."IdKatios" = $1 AND (g."SKU" = $2 OR g."SKP1" = $2) AND a."Atributo" = $3 AND a."Valor" = $4) THEN 1 ELSE 0 END)::text
$$;

-- The stock an item would have at a location after taking the quantity.
CREATE OR REPLACE FUNCTION "validarRestriccionInvNegativo"("IDKATIOS" varchar, "SKU" varchar, "CANTIDAD" numeric, "UBICACION" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", coalesce((SELECT sum(s."Valor"::numeric) FROM "M3SaldosItemUb" s WHERE s."IdKatios" = $1 AND s."Item" = $2 AND s."Concepto" = 'CANTIDAD'
        AND (s."Ubicacion" = $4 OR s."Ubicacion" IN (SELECT i."IDUbiInventario" FROM "M3UbiInventario" i WHERE i."IdKatios" = $1 AND i."IDUbicacion" = $4))), 0) - $3)::text
$$;

-- The shipping an order pays: the shipping form's cost for the postal code, waived from its
-- minimum amount on.
CREATE OR REPLACE FUNCTION "getInfoPrdGastosEnvio"("IDKATIOS" varchar, "CODPOSTAL" varchar, "UBICACION" varchar, "VALORPEDIDO" numeric, "TIPOENVIO" varchar,
    "PAIS" varchar DEFAULT '', "COLONIA" varchar DEFAULT '')
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "ENVIO", xmlattributes(f."IdFormaEnvio" AS "IdFormaEnvio", f."Nombre" AS "Nombre", f."SKUEnvio" AS "SKU",
               CASE WHEN f."MontoMinimo" IS NOT NULL AND $4 >= f."MontoMinimo" THEN 0 ELSE f."Costo" END AS "Costo", $2 AS "CodPostal", $3 AS "Ubicacion"))
        FROM "M3FormasEnvio" f WHERE f."IdKatios" = $1 AND f."IdFormaEnvio"::text = $5 AND (f."CodPostales" = '*' OR $2 = ANY (string_to_array(replace(f."CodPostales", ' ', ''), ',')))))::text
$$;

-- Which of a list of IdM3 (a comma list) the server holds for a process type, and their journal entry.
CREATE OR REPLACE FUNCTION "M3_AuditoriaCtivosServer"("IDKATIOS" varchar, "IDM3S" varchar, "IDPROCESO" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "AUDITORIA", xmlattributes(i AS "IdM3", p."IDDiario" IS NOT NULL AS "Existe", p."IDDiario" AS "IDDiario"))::text, '' ORDER BY i)
      FROM unnest(string_to_array(replace($2, ' ', ''), ',')) i
      LEFT JOIN "M3Procesos" p ON p."IdKatios" = $1 AND p."IdM3" = i AND coalesce($3, p."TMIdProceso") = p."TMIdProceso"
$$;

-- The store's activities, a promotion, and the billing data of a demo customer.
INSERT INTO "M3TActividadesProcesos" ("IdLorrinix", "IdActividad", "Actividad", "IdProceso", "Nombre", "Orden") VALUES
    ('DEMO', 1, 'Ventas', 'TicketVenta', 'Venta de mostrador', 1), ('DEMO', 1, 'Ventas', 'PedidoWeb', 'Pedido en linea', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "M3DinByActividad" VALUES
    ('DEMO', 1, 'Ventas', 'CANAL', 'LISTA', 'Canal de venta', '{"OPCIONES":["MOSTRADOR","TELEFONO"]}', true, 'MOSTRADOR', '*'),
    ('DEMO', 1, 'Ventas', 'IdCuenta', 'TEXTO', 'Cuenta del cliente', NULL, false, NULL, 'TicketVenta')
ON CONFLICT DO NOTHING;
INSERT INTO "M3ENCPROMO" VALUES ('DEMO', 1, 'Taza al 10%', 'DESCUENTO', 'PORCENTAJE', '2026-01-01', '2099-12-31', true, '{"PORCENTAJE":10}', false) ON CONFLICT DO NOTHING;
INSERT INTO "M3CONDIAGRUPACION" VALUES ('DEMO', 1, 1, '1', 'Y') ON CONFLICT DO NOTHING;
INSERT INTO "M3CONDIPROMO" VALUES ('DEMO', 1, 1, 'SKU', 'TAZ350', NULL) ON CONFLICT DO NOTHING;
INSERT INTO "M3DETCONDIPROMO" VALUES ('DEMO', 1, 1, 'CANTIDADMINIMA', '1', NULL) ON CONFLICT DO NOTHING;
-- A web order moves on to its picking (SURT: the store of its postal code, else the stores with
-- most stock, as a PKG process in the spool), to the store whose stock serves it (CUBICINV), or has
-- its other classifications registered (CLA).
INSERT INTO "M3ReglasSurtido" VALUES
    ('DEMO', '1', 'TIENDA_CP', '<PARAMETROS><COMPLETO>true</COMPLETO></PARAMETROS>'),
    ('DEMO', '2', 'TIENDA_MAY_CANTIDAD', '<PARAMETROS><COMPLETO>false</COMPLETO><TIENDAS>1,2</TIENDAS></PARAMETROS>')
ON CONFLICT DO NOTHING;
UPDATE "M3TActividadesProcesos" SET "JConfiguracion" = '{"ReglasSurtido":"1,2"}' WHERE "IdLorrinix" = 'DEMO' AND "IdProceso" = 'PedidoWeb' AND "JConfiguracion" IS NULL;
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'PedidoWeb', 'Activo', 'Pedido', 'Activo', 'Surtido', 'PROCESO', 'SURT', '3035'),
    ('DEMO', 'PedidoWeb', 'Activo', 'Surtido', 'Activo', 'Inventario', 'PROCESO', 'CUBICINV', '3035'),
    ('DEMO', 'PedidoWeb', 'Activo', 'Pedido', 'Activo', 'Clasificado', 'PROCESO', 'CLA', '3035')
ON CONFLICT DO NOTHING;
INSERT INTO "M3DatosFacturacion" ("IdKatios", "RFC", "RazonSocial", "RegFiscal", "CodPostal") VALUES ('DEMO', 'RUAA800101AB1', 'Ana Ruiz', '612', '06000') ON CONFLICT DO NOTHING;

-- ============================================================ procedures: loyalty accounts
CREATE OR REPLACE FUNCTION "M3XmlSaldo"(x "M3SaldosXCuenta")
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3SaldosXCuenta", xmlattributes(x."Documento" AS "Documento", x."TDoc" AS "TDocTitular", x."NDoc" AS "NDocTitular",
               x."NomCuenta" AS "NomCuenta", x."ValCuenta" AS "ValCuenta", x."Fecha" AS "Fecha"))
$$;

-- Takes a movement off an account's balance ('*': the document's account); a balance may not go
-- below zero.
CREATE OR REPLACE FUNCTION "actualizar_saldo_fidelizacion"("IDKATIOS" varchar, "DOCUMENTO" varchar, "VALORCUENTA" numeric, "NOMCUENTA" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE saldo numeric;
BEGIN
    UPDATE "M3SaldosXCuenta" s SET "ValCuenta" = s."ValCuenta" - "VALORCUENTA", "Fecha" = now()
     WHERE s."IdKatios" = "IDKATIOS" AND s."Documento" = "DOCUMENTO" AND "NOMCUENTA" IN ('*', s."NomCuenta")
       AND s."NomCuenta" = (SELECT min(c."NomCuenta") FROM "M3SaldosXCuenta" c WHERE c."IdKatios" = "IDKATIOS" AND c."Documento" = "DOCUMENTO" AND "NOMCUENTA" IN ('*', c."NomCuenta"))
    RETURNING s."ValCuenta" INTO saldo;
    IF saldo IS NULL THEN RAISE EXCEPTION 'La cuenta % del documento % no existe', "NOMCUENTA", "DOCUMENTO"; END IF;
    IF saldo < 0 THEN RAISE EXCEPTION 'Saldo insuficiente en la cuenta % del documento %', "NOMCUENTA", "DOCUMENTO"; END IF;
END $$;

CREATE OR REPLACE FUNCTION "get_saldo_doc_fidelizacion"("IDKATIOS" varchar, "DOCUMENTO" varchar, "NOMCUENTA" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlSaldo"(s)::text, '' ORDER BY s."NomCuenta") FROM "M3SaldosXCuenta" s
     WHERE s."IdKatios" = $1 AND s."Documento" = $2 AND coalesce($3, '*') IN ('*', s."NomCuenta")
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "m3InsertSaldoXCuenta"("IDKATIOS" varchar, "DOCUMENTO" varchar, "TDOCTITULAR" varchar, "NDOCTITULAR" varchar, "NOMCUENTA" varchar, "VALCUENTA" numeric)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF EXISTS (SELECT 1 FROM "M3SaldosXCuenta" s WHERE s."IdKatios" = "IDKATIOS" AND s."Documento" = "DOCUMENTO" AND s."NomCuenta" = "NOMCUENTA") THEN
        RAISE EXCEPTION 'La cuenta % del documento % ya existe', "NOMCUENTA", "DOCUMENTO";
    END IF;
    INSERT INTO "M3SaldosXCuenta" ("IdKatios", "Documento", "TDoc", "NDoc", "NomCuenta", "ValCuenta") VALUES ("IDKATIOS", "DOCUMENTO", "TDOCTITULAR", "NDOCTITULAR", "NOMCUENTA", coalesce("VALCUENTA", 0));
END $$;

-- The engine's forms of the same: a new account, and a balance set.
CREATE OR REPLACE FUNCTION "m3_insert_saldo_x_cuenta"("IDKATIOS" varchar, "DOCUMENTO" varchar, "TDOC" varchar, "NDOC" varchar, "NOMBRECUENTA" varchar, "VALORCUENTA" numeric)
RETURNS SETOF text LANGUAGE sql AS $$ SELECT "m3InsertSaldoXCuenta"($1, $2, $3, $4, $5, $6) $$;

CREATE OR REPLACE FUNCTION "m3_update_saldo_x_cuenta"("IDKATIOS" varchar, "DOCUMENTO" varchar, "TDOC" varchar, "NDOC" varchar, "NOMBRECUENTA" varchar, "VALORCUENTA" numeric)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "M3SaldosXCuenta" SET "ValCuenta" = $6, "Fecha" = now() WHERE "IdKatios" = $1 AND "Documento" = $2 AND "NomCuenta" = $5 RETURNING NULL::text
$$;

-- Issues an account's one-use code (its hash; the caller answers the code itself), and checks one
-- issued in the last ten minutes, which it uses up.
CREATE OR REPLACE FUNCTION "M3_ADDCuentasAutorizacion"("IDKATIOS" varchar, "DOCUMENTO" varchar, "NOMCUENTA" varchar, "FECHAINICIO" timestamp, "VALOR" varchar)
RETURNS text LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3SaldosXCuenta" s WHERE s."IdKatios" = "IDKATIOS" AND s."Documento" = "DOCUMENTO" AND s."NomCuenta" = "NOMCUENTA") THEN
        RAISE EXCEPTION 'La cuenta % del documento % no existe', "NOMCUENTA", "DOCUMENTO";
    END IF;
    INSERT INTO "M3CuentasAutorizacion" VALUES ("IDKATIOS", "DOCUMENTO", "NOMCUENTA", "FECHAINICIO", "VALOR")
    ON CONFLICT ("IdKatios", "Documento", "NomCuenta") DO UPDATE SET "FechaInicio" = EXCLUDED."FechaInicio", "Valor" = EXCLUDED."Valor";
    RETURN xmlelement(name "RESPUESTA", xmlelement(name "M3CuentasAutorizacion", xmlattributes("DOCUMENTO" AS "Documento", "NOMCUENTA" AS "NomCuenta",
        "FECHAINICIO" AS "FechaInicio", "VALOR" AS "Valor")))::text;
END $$;

CREATE OR REPLACE FUNCTION "validacionAutorizacionM3Cuentas"("IDKATIOS" varchar, "DOCUMENTO" varchar, "NOMCUENTA" varchar, "VALOR" varchar)
RETURNS text LANGUAGE sql AS $$
    WITH usada AS (DELETE FROM "M3CuentasAutorizacion" a WHERE a."IdKatios" = $1 AND a."Documento" = $2 AND a."NomCuenta" = $3 AND a."Valor" = $4
                      AND a."FechaInicio" > localtimestamp - interval '10 minutes' RETURNING a.*)
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "M3CuentasAutorizacion", xmlelement(name "Documento", u."Documento"), xmlelement(name "NomCuenta", u."NomCuenta")) FROM usada u))::text
$$;

-- The movements of an account: the journal's postings on it.
CREATE OR REPLACE FUNCTION "m3_get_movimientos_fidelizacion"("IDKATIOS" varchar, "DOCUMENTO" varchar, "NOMCUENTA" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "MOVIMIENTO", xmlattributes(e."IdDiario" AS "IdDiario", di."FechaDia" AS "Fecha", e."Referencia" AS "Referencia", e."IdM3" AS "IdM3",
               d."NombreConcepto" AS "Cuenta", d."Debito" AS "Debito", d."Credito" AS "Credito", d."Accion" AS "Accion"))::text, '' ORDER BY e."IdDiario", d."IdDetalle")
      FROM "M3_EncItems" e JOIN "M3_Detalle" d ON d."IdKatios" = e."IdKatios" AND d."IdDiario" = e."IdDiario" AND d."IdEncabezado" = e."IdEncabezado"
      LEFT JOIN "Diario" di ON di."IdKatios" = e."IdKatios" AND di."IdDiario" = e."IdDiario"
     WHERE e."IdKatios" = $1 AND e."IdEntidad" = $2 AND coalesce($3, '*') IN ('*', d."Memo")
    HAVING count(*) > 0
$$;

-- The accounts of a person (JSON) and the total of an account over every holder (JSON).
CREATE OR REPLACE FUNCTION "m3_getSaldosByNdocAndNomCuenta"("IDKATIOS" varchar, "NDOC" varchar, "TDOC" varchar, "NOMCUENTA" varchar DEFAULT '*')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('Documento', s."Documento", 'TDoc', s."TDoc", 'NDoc', s."NDoc", 'NomCuenta', s."NomCuenta", 'ValCuenta', s."ValCuenta") ORDER BY s."NomCuenta", s."Documento")::text
      FROM "M3SaldosXCuenta" s WHERE s."IdKatios" = $1 AND s."NDoc" = $2 AND coalesce($3, '') IN ('', s."TDoc") AND coalesce($4, '*') IN ('*', s."NomCuenta")
    HAVING count(*) > 0
$$;

CREATE OR REPLACE FUNCTION "m3_getSaldoConsolidadoByTercero"("IDKATIOS" varchar, "NOMCUENTA" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('TDoc', x."TDoc", 'NDoc', x."NDoc", 'NomCuenta', $2, 'Cuentas', x.n, 'Saldo', x.v) ORDER BY x."NDoc")::text
      FROM (SELECT s."TDoc", s."NDoc", count(*) n, sum(s."ValCuenta") v FROM "M3SaldosXCuenta" s WHERE s."IdKatios" = $1 AND s."NomCuenta" = $2 GROUP BY 1, 2) x
    HAVING count(*) > 0
$$;
INSERT INTO "M3SaldosXCuenta" ("IdKatios", "Documento", "TDoc", "NDoc", "NomCuenta", "ValCuenta") VALUES
    ('DEMO', '52000111', 'CC', '52000111', 'MONEDERO', 150), ('DEMO', '52000222', 'CC', '52000222', 'MONEDERO', 40)
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: coupons
-- A coupon of a campaign, generated by a process (the engine's registration of an item that
-- carries M3DetCupones): answers 1 when it was created.
CREATE OR REPLACE FUNCTION "m3_generate_cupon"("IDKATIOS" varchar, "ID_DET_CUPON" varchar, "ID_ENC_CUPON" integer, "ID_M3_GEN" varchar, "ID_PROCESO_GEN" varchar)
RETURNS integer LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3EncCupon" c WHERE c."IdKatios" = "IDKATIOS" AND c."IdCupon" = "ID_ENC_CUPON") THEN
        RAISE EXCEPTION 'La campaña de cupones % no existe', "ID_ENC_CUPON";
    END IF;
    INSERT INTO "M3DetCupon" ("IdKatios", "IdDetCupon", "IdCupon", "IdM3Generacion", "IdProcesoGeneracion")
    VALUES ("IDKATIOS", "ID_DET_CUPON", "ID_ENC_CUPON", "ID_M3_GEN", "ID_PROCESO_GEN") ON CONFLICT DO NOTHING;
    RETURN CASE WHEN FOUND THEN 1 ELSE 0 END;
END $$;

CREATE OR REPLACE FUNCTION "M3XmlDetCupon"(d "M3DetCupon") RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3DetCupon", xmlattributes(d."IdDetCupon" AS "IdDetCupon", d."Redimido" AS "Redimido", d."IdM3Generacion" AS "IdM3Generacion",
        d."IdProcesoGeneracion" AS "IdProcesoGeneracion", d."Estado" AS "Estado", d."IdCupon" AS "IdCupon", d."FechaGeneracion" AS "FechaGeneracion"))
$$;

-- The coupons a process generated (one root, CUPONES).
CREATE OR REPLACE FUNCTION "m3_get_cupones_generados_by_proceso"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CUPONES", xmlagg("M3XmlDetCupon"(d) ORDER BY d."IdDetCupon"))::text
      FROM "M3DetCupon" d WHERE d."IdKatios" = $1 AND d."IdM3Generacion" = $2 AND d."IdProcesoGeneracion" = $3
    HAVING count(*) > 0
$$;

-- A coupon with its campaign (M3EncCupon holding the M3DetCupon).
CREATE OR REPLACE FUNCTION "getCuponByIdDet"("IDKATIOS" varchar, "IDDETCUPON" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3EncCupon", xmlattributes(c."IdCupon" AS "IdCupon", c."IdPromoRedencion" AS "IdPromoRedencion", c."AplMultiples" AS "AplMultiples",
               c."IdReporte" AS "IdReporte"), "M3XmlDetCupon"(d))::text
      FROM "M3DetCupon" d JOIN "M3EncCupon" c ON c."IdKatios" = d."IdKatios" AND c."IdCupon" = d."IdCupon"
     WHERE d."IdKatios" = $1 AND d."IdDetCupon" = $2
$$;

-- Redeems a coupon (a payment's CUPON dynamic value): once, and only while it is active.
CREATE OR REPLACE FUNCTION "redimirCupon"("IDKATIOS" varchar, "IDDETCUPON" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE r "M3DetCupon";
BEGIN
    SELECT * INTO r FROM "M3DetCupon" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdDetCupon" = "IDDETCUPON" FOR UPDATE;
    IF NOT FOUND THEN RAISE EXCEPTION 'El cupon % no existe', "IDDETCUPON"; END IF;
    IF r."Redimido" OR r."Estado" <> 1 THEN RAISE EXCEPTION 'El cupon % ya fue redimido o no esta activo', "IDDETCUPON"; END IF;
    UPDATE "M3DetCupon" d SET "Redimido" = true, "FechaRedencion" = localtimestamp WHERE d."IdKatios" = "IDKATIOS" AND d."IdDetCupon" = "IDDETCUPON";
END $$;

-- The demo store's coupon campaign: a mug sale gives coupons for the next visit.
INSERT INTO "M3EncCupon" ("IdKatios", "IdCupon", "Descripcion", "IdPromoRedencion", "AplMultiples", "IdReporte") VALUES
    ('DEMO', 1, 'Cupon de regreso: 10% en la siguiente compra', 1, false, 'CUPON')
ON CONFLICT DO NOTHING;

-- ============================================================ E-invoicing (CFDI)
-- The company's issuers (FEIdXEmpresa: RFC, certificate number, key file, XMLConfig the
-- CONFIGURACION document with FACTURAMX's stamping, signing and receiver settings and the CFDI
-- uses catalogue, xDocumentos the templates), the folio packages bought (FEPaqFolio: stamps
-- TimbreInic..TimbreFin, TimbreAct used), the series (FESeries: the next Folio) and the series each
-- location issues per document type (FESeriesXUbic.IdTrx: I invoice, E credit note, P payment).
CREATE TABLE IF NOT EXISTS "FEIdXEmpresa" (
    "IdKatios"    varchar(20)  NOT NULL,
    "Id"          varchar(13)  NOT NULL,
    "Certificado" varchar(20)  NOT NULL,
    "LLave"       varchar(100) NOT NULL,
    "XMLConfig"   text         NOT NULL,
    "xDocumentos" text         NOT NULL DEFAULT '<DOCUMENTOS><DOC Id="FElectronica" Plantilla="FacturaElectronica"/><DOC Id="NCElectronica" Plantilla="NotaCredito"/></DOCUMENTOS>',
    PRIMARY KEY ("IdKatios", "Id")
);

CREATE TABLE IF NOT EXISTS "FEPaqFolio" (
    "IdKatios"   varchar(20) NOT NULL,
    "IdPaquete"  numeric     NOT NULL,
    "TimbreAct"  numeric     NOT NULL DEFAULT 0,
    "TimbreInic" numeric     NOT NULL DEFAULT 0,
    "TimbreFin"  numeric     NOT NULL DEFAULT 0,
    "Fecha"      timestamp   NOT NULL DEFAULT localtimestamp,
    PRIMARY KEY ("IdKatios", "IdPaquete")
);

CREATE TABLE IF NOT EXISTS "FESeries" (
    "IdKatios"  varchar(20) NOT NULL,
    "Serie"     varchar(25) NOT NULL,
    "IdEmpresa" varchar(13) NOT NULL,
    "IdPaquete" numeric     NOT NULL,
    "Folio"     numeric     NOT NULL DEFAULT 1,
    PRIMARY KEY ("IdKatios", "Serie")
);

CREATE TABLE IF NOT EXISTS "FESeriesXUbic" (
    "IdKatios"    varchar(20) NOT NULL,
    "IDUbicacion" varchar(20) NOT NULL,
    "IdTrx"       varchar(5)  NOT NULL,
    "Serie"       varchar(25) NOT NULL,
    PRIMARY KEY ("IdKatios", "IDUbicacion", "IdTrx")
);

-- IU_InfoFacturaElectronica: the issuer (its XMLConfig must be XML), then each series with its package.
CREATE OR REPLACE PROCEDURE "FE_CUFEIdXEmpresa"("IDKATIOS" varchar, "IDEMPRESA" varchar, "CERTIFICADO" varchar, "LLAVE" varchar, "XMLCONFIG" text)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce("IDEMPRESA", '') = '' OR coalesce("CERTIFICADO", '') = '' THEN RAISE EXCEPTION 'El RFC y el certificado del emisor son obligatorios'; END IF;
    PERFORM "XMLCONFIG"::xml;
    INSERT INTO "FEIdXEmpresa" ("IdKatios", "Id", "Certificado", "LLave", "XMLConfig") VALUES ("IDKATIOS", "IDEMPRESA", "CERTIFICADO", "LLAVE", "XMLCONFIG")
    ON CONFLICT ("IdKatios", "Id") DO UPDATE SET "Certificado" = EXCLUDED."Certificado", "LLave" = EXCLUDED."LLave", "XMLConfig" = EXCLUDED."XMLConfig";
END $$;

-- A Folio of 0 keeps the series' next folio (1 for a new series).
CREATE OR REPLACE PROCEDURE "FE_CUSERIESYPAQFOLIO"("IDKATIOS" varchar, "IEMPRESA" varchar, "SERIE" varchar, "PAQUETE" float8, "TIMBREACT" float8,
    "TIMBREINI" float8, "TIMBREFIN" float8, "FECHA" date, "FOLIO" float8)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "FEIdXEmpresa" e WHERE e."IdKatios" = "IDKATIOS" AND e."Id" = "IEMPRESA") THEN RAISE EXCEPTION 'El emisor % no existe', "IEMPRESA"; END IF;
    IF coalesce("SERIE", '') = '' OR "TIMBREINI" > "TIMBREFIN" THEN RAISE EXCEPTION 'Serie % o paquete de folios % no validos', "SERIE", "PAQUETE"; END IF;
    INSERT INTO "FEPaqFolio" VALUES ("IDKATIOS", "PAQUETE", "TIMBREACT", "TIMBREINI", "TIMBREFIN", "FECHA")
    ON CONFLICT ("IdKatios", "IdPaquete") DO UPDATE SET "TimbreAct" = EXCLUDED."TimbreAct", "TimbreInic" = EXCLUDED."TimbreInic", "TimbreFin" = EXCLUDED."TimbreFin", "Fecha" = EXCLUDED."Fecha";
    INSERT INTO "FESeries" VALUES ("IDKATIOS", "SERIE", "IEMPRESA", "PAQUETE", coalesce(nullif("FOLIO", 0), 1))
    ON CONFLICT ("IdKatios", "Serie") DO UPDATE SET "IdEmpresa" = EXCLUDED."IdEmpresa", "IdPaquete" = EXCLUDED."IdPaquete",
        "Folio" = coalesce(nullif("FOLIO", 0), "FESeries"."Folio");
END $$;

-- The issuers as IU_InfoFacturaElectronica takes them, with their series and the locations' series.
CREATE OR REPLACE FUNCTION "FE_GETINFOFACTURA"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "FACTURA", xmlforest(e."Id" AS "Id", e."Certificado" AS "Certificado", e."LLave" AS "Llave"),
               xmlelement(name "xmlConfig", e."XMLConfig"::xml),
               (SELECT xmlagg(xmlelement(name "FESeries", xmlforest(s."Serie" AS "Serie", s."IdPaquete" AS "IdPaquete", p."TimbreAct" AS "TimbreActual",
                          p."TimbreInic" AS "TimbreInic", p."TimbreFin" AS "TimbreFin", p."Fecha"::date AS "Fecha", s."Folio" AS "Folio")) ORDER BY s."Serie")
                  FROM "FESeries" s JOIN "FEPaqFolio" p ON p."IdKatios" = s."IdKatios" AND p."IdPaquete" = s."IdPaquete"
                 WHERE s."IdKatios" = e."IdKatios" AND s."IdEmpresa" = e."Id"),
               (SELECT xmlagg(xmlelement(name "SerieXUbic", xmlforest(x."IDUbicacion" AS "IdUbicacion", x."Serie" AS "Serie", x."IdTrx" AS "IdTrx")) ORDER BY x."IDUbicacion", x."IdTrx")
                  FROM "FESeriesXUbic" x JOIN "FESeries" s ON s."IdKatios" = x."IdKatios" AND s."Serie" = x."Serie" WHERE x."IdKatios" = e."IdKatios" AND s."IdEmpresa" = e."Id"))::text
      FROM "FEIdXEmpresa" e WHERE e."IdKatios" = "IDKATIOS" ORDER BY e."Id"
$$;

-- delInsSeriesxUbic: the location's series are deleted and given again, in one transaction.
CREATE OR REPLACE FUNCTION "FE_DelSeriesxUbic"("IDKATIOS" varchar, "IDUBICACION" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    DELETE FROM "FESeriesXUbic" x WHERE x."IdKatios" = "IDKATIOS" AND x."IDUbicacion" = "IDUBICACION" RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "FE_InsSeriesxUbic"("IDKATIOS" varchar, "IDUBICACION" varchar, "SERIE" varchar, "IDTRX" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3Ubicaciones" u WHERE u."IdKatios" = "IDKATIOS" AND u."IDUbicacion" = "IDUBICACION") THEN RAISE EXCEPTION 'La ubicacion % no existe', "IDUBICACION"; END IF;
    IF NOT EXISTS (SELECT 1 FROM "FESeries" s WHERE s."IdKatios" = "IDKATIOS" AND s."Serie" = "SERIE") THEN RAISE EXCEPTION 'La serie % no existe', "SERIE"; END IF;
    IF "IDTRX" NOT IN ('I', 'E', 'P') THEN RAISE EXCEPTION 'El tipo de comprobante % no existe', "IDTRX"; END IF;
    INSERT INTO "FESeriesXUbic" VALUES ("IDKATIOS", "IDUBICACION", "IDTRX", "SERIE");
END $$;

-- A location as M3Ubicacion with its FESeries (each with its FEIdXEmpresa and FEPaqFolio) and its
-- additional attributes (Direccion from the location when it has no such attribute).
CREATE OR REPLACE FUNCTION "FEXmlUbicacion"(pk varchar, pubic varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3UBICACION", xmlattributes(u."IDUbicacion" AS "IDUbicacion", u."Nombre" AS "Nombre", u."TipoUbicacion" AS "TipoUbicacion", u."Estado" AS "Estado"),
               (SELECT xmlagg(xmlelement(name "FESeries", xmlattributes(s."Serie" AS "Serie", s."IdPaquete" AS "IdPaquete", s."IdEmpresa" AS "IdEmpresa", x."IdTrx" AS "TRX", s."Folio" AS "Folio"),
                          xmlelement(name "FEIdXEmpresa", xmlattributes(e."Id" AS "Id", e."Certificado" AS "Certificado", e."LLave" AS "LLave", e."XMLConfig" AS "XMLConfig", e."xDocumentos" AS "xDocumentos")),
                          xmlelement(name "FEPaqFolio", xmlattributes(p."IdPaquete" AS "IdPaquete", p."TimbreAct" AS "TimbreAct", p."TimbreInic" AS "TimbreInic", p."TimbreFin" AS "TimbreFin", p."Fecha" AS "Fecha")))
                          ORDER BY x."IdTrx")
                  FROM "FESeriesXUbic" x JOIN "FESeries" s ON s."IdKatios" = x."IdKatios" AND s."Serie" = x."Serie"
                  JOIN "FEIdXEmpresa" e ON e."IdKatios" = s."IdKatios" AND e."Id" = s."IdEmpresa" JOIN "FEPaqFolio" p ON p."IdKatios" = s."IdKatios" AND p."IdPaquete" = s."IdPaquete"
                 WHERE x."IdKatios" = u."IdKatios" AND x."IDUbicacion" = u."IDUbicacion"),
               (SELECT xmlagg(xmlelement(name "M3UbiAdicionales", xmlattributes(a."Atributo" AS "Atributo", a."Valor" AS "Valor")))
                  FROM (SELECT a."Atributo", a."Valor" FROM "M3UbiAdicionales" a WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion"
                        UNION ALL SELECT 'Direccion', u."Direccion" WHERE u."Direccion" IS NOT NULL AND NOT EXISTS (SELECT 1 FROM "M3UbiAdicionales" d
                              WHERE d."IdKatios" = u."IdKatios" AND d."IDUbicacion" = u."IDUbicacion" AND d."Atributo" = 'Direccion')) a))
      FROM "M3Ubicaciones" u WHERE u."IdKatios" = pk AND u."IDUbicacion" = pubic
$$;

CREATE OR REPLACE FUNCTION "M3_GetUbicacionByFE"("IDKATIOS" varchar, "IDUBICACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "FEXmlUbicacion"("IDKATIOS", "IDUBICACION")::text $$;

-- The locations that issue e-invoices (those with series).
CREATE OR REPLACE FUNCTION "M3_GetAllUbicacionesByFE"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "FEXmlUbicacion"("IDKATIOS", x."IDUbicacion")::text FROM (SELECT DISTINCT "IDUbicacion" FROM "FESeriesXUbic" WHERE "IdKatios" = "IDKATIOS") x ORDER BY x."IDUbicacion"
$$;

-- CancelarFE by FOLIO: the UUIDs of the documents with these folios (FOLIO or SERIE-FOLIO, comma-separated),
-- as RESPUESTA/Folios/Folio (none found: an empty Folios).
CREATE OR REPLACE FUNCTION "getUUIDfromFolio"("IDKATIOS" varchar, "FOLIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlelement(name "Folios", xmlagg(xmlelement(name "Folio", xmlattributes(x.uuid AS "UUID")))))::text FROM (SELECT DISTINCT u."Valor" AS uuid
      FROM "DiarioAdicionales" f JOIN "DiarioAdicionales" u ON u."IdKatios" = f."IdKatios" AND u."IdDiario" = f."IdDiario" AND u."Atributo" = 'UUID'
      LEFT JOIN "DiarioAdicionales" s ON s."IdKatios" = f."IdKatios" AND s."IdDiario" = f."IdDiario" AND s."Atributo" = 'SERIE'
     WHERE f."IdKatios" = "IDKATIOS" AND f."Atributo" = 'FOLIO'
       AND (f."Valor" = ANY (string_to_array(replace("FOLIOS", ' ', ''), ',')) OR s."Valor" || '-' || f."Valor" = ANY (string_to_array(replace("FOLIOS", ' ', ''), ',')))) x
$$;

-- CancelarFE: the journals stamped with these UUIDs (a comma-separated list; cancelled by FOLIO, the
-- folios, as getUUIDfromFolio reads them) lose their mark; answers the processes of those journals (IdM3, comma-separated).
CREATE OR REPLACE FUNCTION "desmarcarFEGeneradaV2"("IDKATIOS" varchar, "UUID" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    WITH d AS (UPDATE "Diario" d SET "Dato2" = '', "Dato3" = '' WHERE d."IdKatios" = "IDKATIOS" AND d."Dato3" <> ''
                  AND (upper(d."Dato3") = ANY (string_to_array(upper(replace("UUID", ' ', '')), ','))
                       OR upper(d."Dato3") IN (SELECT upper(f."UUID") FROM "getUUIDfromFolio"("IDKATIOS", "UUID") g, xmltable('/RESPUESTA/Folios/Folio' PASSING CAST(g AS xml) COLUMNS "UUID" text PATH '@UUID') f))
                  RETURNING d."IdDiario"::varchar AS id)
    SELECT string_agg(DISTINCT p."IdM3", ',') FROM "M3Procesos" p JOIN d ON d.id IN (p."IDDiario", p."IDDiarioCierre") WHERE p."IdKatios" = "IDKATIOS"
$$;

-- cancelar_FE: the journals (a comma-separated list) lose their stamped mark and UUID.
CREATE OR REPLACE FUNCTION "desmarcarFEGenerada"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "Diario" d SET "Dato2" = '', "Dato3" = ''
     WHERE d."IdKatios" = "IDKATIOS" AND d."IdDiario"::text = ANY (string_to_array(replace("IDDIARIO", ' ', ''), ',')) RETURNING NULL::text
$$;

-- generar_FE_individual: the e-invoice setup of a journal's transaction, the TipoComprobante and
-- AccionFE attributes of its definition (TRX.TRXDefinicion); without them the caller answers its own error.
CREATE OR REPLACE FUNCTION "getConfigFEFromProcesos"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlelement(name "TRX", xmlattributes(t."IdTrx" AS "IdTrx",
               (xpath('/*/@TipoComprobante', x.def))[1]::text AS "TipoComprobante", (xpath('/*/@AccionFE', x.def))[1]::text AS "AccionFE")))::text
      FROM "Diario" d JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx",
           LATERAL (SELECT CASE WHEN xml_is_well_formed_document(t."TRXDefinicion") THEN t."TRXDefinicion"::xml END AS def) x
     WHERE d."IdKatios" = "IDKATIOS" AND d."IdDiario"::text = "IDDIARIO"
$$;

-- The payment form (SAT code) a journal was invoiced with, as RESPUESTA/DA.
CREATE OR REPLACE FUNCTION "getFormaPagoFromDiarioAdicionales"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlelement(name "DA", xmlattributes(a."Valor" AS "FE_FORMAPAGO")))::text
      FROM "DiarioAdicionales" a WHERE a."IdKatios" = "IDKATIOS" AND a."IdDiario" = "IDDIARIO" AND a."Atributo" = 'FE_FORMAPAGO'
$$;

-- A grouped invoice's bridge journals (PUENTE_DIARIO, comma-separated): the principal journal of
-- each (the one it follows, IdSeguimiento, else itself), comma-separated.
CREATE OR REPLACE FUNCTION "GET_DIARIOSPRINCIPALES"("IDKATIOS" varchar, "IDDIARIOS" varchar)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT coalesce(string_agg(DISTINCT CASE WHEN coalesce(d."IdSeguimiento", '') IN ('', '0') THEN d."IdDiario"::text ELSE d."IdSeguimiento" END, ','), '')
      FROM "Diario" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdDiario"::text = ANY (string_to_array(replace("IDDIARIOS", ' ', ''), ','))
$$;

-- getPathFEFromDiario: a journal and the journals that follow it, their transaction and marks, as
-- RESPUESTA/C1 in one document (the caller reads it as one).
CREATE OR REPLACE FUNCTION "getIdDiarioTrxByIdDiario"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "C1", xmlattributes(d."IdDiario" AS "IDDIARIO", d."IdTrx" AS "IDTRX",
               coalesce(d."Dato2", '') AS "DATO2", coalesce(d."Dato3", '') AS "DATO3")) ORDER BY d."IdDiario"))::text
      FROM "Diario" d WHERE d."IdKatios" = "IDKATIOS" AND ("IDDIARIO" IN (d."IdDiario"::text, d."IdSeguimiento"))
    HAVING count(*) > 0
$$;

-- getPathFEFromDiario: the grouped process (IdM3 M3A...) whose invoice also stamped this individual
-- journal (the same UUID), as RESPUESTA/M3P; none: an empty RESPUESTA.
CREATE OR REPLACE FUNCTION "getProcesoAgrupadoByDiarioIndividual"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "M3P", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "TMIdProceso", p."IDDiario" AS "IDDiario"))
      FROM "DiarioAdicionales" u JOIN "DiarioAdicionales" g ON g."IdKatios" = u."IdKatios" AND g."Atributo" = 'UUID' AND g."Valor" = u."Valor" AND g."IdDiario" <> u."IdDiario"
      JOIN "M3Procesos" p ON p."IdKatios" = g."IdKatios" AND p."IDDiario" = g."IdDiario" AND p."IdM3" LIKE 'M3A%'
     WHERE u."IdKatios" = "IDKATIOS" AND u."IdDiario" = "IDDIARIO" AND u."Atributo" = 'UUID' ORDER BY p."Fecha" DESC LIMIT 1))::text
$$;

-- The invoice's folio package: one stamp more used and the next folio of its series, while stamps last.
CREATE OR REPLACE FUNCTION "M3_UPDATE_PAQUETEFOLIOS"("IdLorrinix" varchar, "IdPaquete" numeric)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "FEPaqFolio" p SET "TimbreAct" = p."TimbreAct" + 1
     WHERE p."IdKatios" = "IdLorrinix" AND p."IdPaquete" = "M3_UPDATE_PAQUETEFOLIOS"."IdPaquete" AND p."TimbreInic" + p."TimbreAct" <= p."TimbreFin";
    IF NOT FOUND THEN RAISE EXCEPTION 'El paquete de folios % no existe o se agoto', "IdPaquete"; END IF;
    UPDATE "FESeries" s SET "Folio" = s."Folio" + 1 WHERE s."IdKatios" = "IdLorrinix" AND s."IdPaquete" = "M3_UPDATE_PAQUETEFOLIOS"."IdPaquete";
END $$;

-- The journals (a comma-separated list) of a stamped document: Dato2 its mark (FEGENERADA,
-- NCGENERADA, CPGENERADA), Dato3 its UUID; the folio is kept with the document's attributes.
CREATE OR REPLACE FUNCTION "M3_UPDATEFEGENERADA"("iIdLorrinix" varchar, "IDDIARIO" varchar, "sUUIDentificador" varchar, "DATO2" varchar, "FOLIO" bigint DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql AS $$
    UPDATE "Diario" d SET "Dato2" = "DATO2", "Dato3" = "sUUIDentificador"
     WHERE d."IdKatios" = "iIdLorrinix" AND d."IdDiario"::text = ANY (string_to_array(replace("IDDIARIO", ' ', ''), ',')) RETURNING NULL::text
$$;

-- The e-invoice runs of the company: one FACTURAE per product code of KatiosM3's FACTURAE ('*' all products).
CREATE OR REPLACE FUNCTION "M3_GetEjecucionFE"("iIdLorrinix" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "FACTURAE", xmlelement(name "CODFE", trim(c)))::text
      FROM "KatiosM3" k, unnest(string_to_array(k."Valor", ',')) c WHERE k."IdKatios" = "iIdLorrinix" AND k."Llave" = 'FACTURAE'
$$;

-- The processes of a location not yet stamped (their journal not marked TipoExclusion) whose
-- journal transaction is one of IDTRX, in the date range, not reversed, with an item of the run's
-- product code (CODFE in the item's additional attributes; '*' any item): each as M3P.
CREATE OR REPLACE FUNCTION "M3_GetM3ProcSinFactura"("iIdLorrinix" varchar, "IDTRX" varchar, "IdUbicacion" numeric, "TipoExclusion" varchar,
    "FechaInicial" date, "FechaFinal" date, "CodigoConf" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlProceso"(p."IdKatios", p."IdM3", p."TMIdProceso")::text
      FROM "M3Procesos" p JOIN "Diario" d ON d."IdKatios" = p."IdKatios" AND d."IdDiario"::text = p."IDDiario"
      LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = p."TMIdProceso" AND t."Ctivo" = p."IdM3"
     WHERE p."IdKatios" = "iIdLorrinix" AND p."Ubic1" = "IdUbicacion"::text AND d."IdTrx" = ANY (string_to_array(replace("IDTRX", ' ', ''), ','))
       AND coalesce(d."Dato2", '') <> "TipoExclusion" AND p."Fecha"::date BETWEEN "FechaInicial" AND "FechaFinal" AND coalesce(t."EstadoGeneral", '') <> 'REVERSADO'
       AND (coalesce("CodigoConf", '*') IN ('', '*') OR EXISTS (SELECT 1 FROM "M3PEncItems" e JOIN "M3PGenAdicionales" a ON a."IdKatios" = e."IdKatios" AND a."SKU" = e."IdProducto"
            AND a."Atributo" = 'CODFE' AND a."Valor" = "CodigoConf" WHERE e."IdKatios" = p."IdKatios" AND e."IdM3" = p."IdM3" AND e."TMIdProceso" = p."TMIdProceso"))
     ORDER BY p."Fecha", p."IdM3"
$$;

-- The demo company issues as EDE200101AB1 with the test certificate that stubs/Timbrado/start.sh
-- makes (30001000000500000001.cer, CSD_DEMO.key and CSD_DEMO.pfx, password 12345678a), stamped by
-- FoliosDigitales (the stand-in on 127.0.0.1:8091); both locations invoice in series A and credit in NC.
INSERT INTO "FEIdXEmpresa" ("IdKatios", "Id", "Certificado", "LLave", "XMLConfig") VALUES
    ('DEMO', 'EDE200101AB1', '30001000000500000001', 'CSD_DEMO.key', '<CONFIGURACION><FACTURAMX><TerceroCertificador>FOLIOSDIGITALES</TerceroCertificador>' ||
     '<TimbradoUsuario>demo</TimbradoUsuario><TimbradoClave>demo2026</TimbradoClave><CertificadoClave>12345678a</CertificadoClave><PfxName>CSD_DEMO.pfx</PfxName>' ||
     '<PfxPass>12345678a</PfxPass><DateTimeZoneId>America/Mexico_City</DateTimeZoneId><EmisorNombre>EMPRESA DEMO SA DE CV</EmisorNombre><RegimenFiscal>601</RegimenFiscal>' ||
     '<DescRegimenFiscal>General de Ley Personas Morales</DescRegimenFiscal><CodigoPostal>06000</CodigoPostal>' ||
     '<UsoCFDI>P01</UsoCFDI><UsoCFDINC>G02</UsoCFDINC><ReceptorRfc>XAXX010101000</ReceptorRfc><ReceptorNombre>PUBLICO EN GENERAL</ReceptorNombre></FACTURAMX>' ||
     '<CFDI><CFDI><CODIGO>G01</CODIGO><DESCRIPCION>Adquisicion de mercancias</DESCRIPCION></CFDI><CFDI><CODIGO>G02</CODIGO><DESCRIPCION>Devoluciones, descuentos o bonificaciones</DESCRIPCION></CFDI>' ||
     '<CFDI><CODIGO>G03</CODIGO><DESCRIPCION>Gastos en general</DESCRIPCION></CFDI><CFDI><CODIGO>P01</CODIGO><DESCRIPCION>Por definir</DESCRIPCION></CFDI></CFDI></CONFIGURACION>')
ON CONFLICT DO NOTHING;
INSERT INTO "FEPaqFolio" VALUES ('DEMO', 1, 0, 1, 1000, '2026-01-01'), ('DEMO', 2, 0, 1, 1000, '2026-01-01') ON CONFLICT DO NOTHING;
INSERT INTO "FESeries" VALUES ('DEMO', 'A', 'EDE200101AB1', 1, 1), ('DEMO', 'NC', 'EDE200101AB1', 2, 1) ON CONFLICT DO NOTHING;
INSERT INTO "FESeriesXUbic" VALUES ('DEMO', '1', 'I', 'A'), ('DEMO', '1', 'E', 'NC'), ('DEMO', '2', 'I', 'A'), ('DEMO', '2', 'E', 'NC') ON CONFLICT DO NOTHING;
INSERT INTO "KatiosM3" VALUES ('DEMO', 'FACTURAE', '*') ON CONFLICT DO NOTHING;
-- Sales (TicketVenta) are invoiced and returns (DevolucionTicket: the items come back to stock)
-- credited, each run grouped into one M3AGRP process per location; the stamped documents post
-- their journal transactions.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES
    ('DEMO', '3004', 'Devolucion de mostrador M3', 4, 'PROCESO'), ('DEMO', '3010', 'Factura electronica M3', 4, 'PROCESO'), ('DEMO', '3011', 'Nota de credito electronica M3', 4, 'PROCESO'),
    ('DEMO', '3012', 'Comprobante global M3', 4, 'PROCESO')
ON CONFLICT DO NOTHING;
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'DevolucionTicket', '', '', 'Cerrado', 'Devuelto', 'PROCESO', 'DEV_REG', '3004'),
    ('DEMO', 'M3AGRP', '', '', 'Activo', 'Registro', 'PROCESO', 'AGRP_REG', '3012')
ON CONFLICT DO NOTHING;
INSERT INTO "M3TrxProcesamiento" VALUES ('DEMO', 101, 'DEV_REG', 'CANTIDAD', 'M3SALDOSITEMUB', '+', '@CANTIDAD') ON CONFLICT DO NOTHING;

-- ============================================================ procedures: a change's actions, pending actions
CREATE OR REPLACE FUNCTION "getAccionesByProceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "ESTOrigen" varchar, "SubEstOr" varchar, "EstDestino" varchar, "SubEstadoDes" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "TAccionesProceso", xmlattributes(a."IdAccion" AS "IdAccion", a."IDProceso" AS "IDProceso",
               a."EstOrigen" AS "EstOrigen", a."SubEstadoOri" AS "SubEstadoOri", a."EstDestino" AS "EstDestino", a."SubEstadoDes" AS "SubEstadoDes", a."Accion" AS "Accion"),
               (SELECT xmlagg(xmlelement(name "TAccProcAdicionales", xmlattributes(d."Atributo" AS "Atributo", d."Valor" AS "Valor", d."Estructura" AS "Estructura")) ORDER BY d."Atributo")
                  FROM "TAccProcAdicionales" d WHERE d."IdKatios" = a."IdKatios" AND d."IdAccion" = a."IdAccion")) ORDER BY a."IdAccion"))::text
      FROM "TAccionesProceso" a
     WHERE a."IdKatios" = $1 AND a."IDProceso" = $2 AND a."EstOrigen" = coalesce($3, '') AND a."SubEstadoOri" = coalesce($4, '')
       AND a."EstDestino" = $5 AND a."SubEstadoDes" = $6
$$;

-- The outcome of a process's interface action: OK, or PENDIENTE (counting the attempts).
CREATE OR REPLACE FUNCTION "auM3AccionPendiente"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ACCION" varchar, "ESTADO" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce("IDM3", '') = '' OR coalesce("ACCION", '') = '' THEN RAISE EXCEPTION 'La accion y el proceso son obligatorios'; END IF;
    INSERT INTO "M3AccionPendiente" ("IDLorrinix", "IdM3", "TMIdProceso", "Accion", "Estado") VALUES ("IDKATIOS", "IDM3", "IDPROCESO", "ACCION", "ESTADO")
    ON CONFLICT ("IDLorrinix", "IdM3", "TMIdProceso", "Accion") DO UPDATE
       SET "Estado" = EXCLUDED."Estado", "Intentos" = "M3AccionPendiente"."Intentos" + 1, "Fecha" = localtimestamp;
END $$;

-- The demo sale ticket's payment is pushed to the ERP (IntegracionLantelio's PAYMENT webhook).
INSERT INTO "TAccionesProceso" VALUES
    ('DEMO', 1, 'TicketVenta', 'Activo', 'Venta', 'Activo', 'Pagado', 'PAG'),
    ('DEMO', 2, 'TicketVenta', 'Activo', 'Venta', 'Activo', 'Pagado', 'I-SHY-PAYMENT')
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: customers' billing data
-- A customer's billing data by RFC (one DATOSFACTURACION element).
CREATE OR REPLACE FUNCTION "getDatosFacturacionFromRFC"("IDKATIOS" varchar, "RFC" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DATOSFACTURACION", xmlattributes(f."RFC" AS "RFC", f."RazonSocial" AS "RazonSocial", f."RegFiscal" AS "RegFiscal",
               f."CodPostal" AS "CodPostal", f."Fecha" AS "Fecha"))::text
      FROM "M3DatosFacturacion" f WHERE f."IdKatios" = $1 AND f."RFC" = upper(trim($2))
$$;

-- Adds or updates a customer's billing data: an RFC has 12 (company) or 13 (person) characters.
CREATE OR REPLACE FUNCTION "actualizarRFC"("IDKATIOS" varchar, "RFC" varchar, "CODPOSTAL" varchar, "REGFISCAL" varchar, "RAZONSOCIAL" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF upper(trim(coalesce("RFC", ''))) !~ '^[A-Z&Ñ]{3,4}[0-9]{6}[A-Z0-9]{3}$' THEN RAISE EXCEPTION 'El RFC % no es valido', "RFC"; END IF;
    IF coalesce(trim("RAZONSOCIAL"), '') = '' OR coalesce(trim("CODPOSTAL"), '') !~ '^[0-9]{5}$' THEN
        RAISE EXCEPTION 'La razon social y el codigo postal (5 digitos) del RFC % son obligatorios', "RFC";
    END IF;
    INSERT INTO "M3DatosFacturacion" ("IdKatios", "RFC", "RazonSocial", "RegFiscal", "CodPostal") VALUES ("IDKATIOS", upper(trim("RFC")), trim("RAZONSOCIAL"), "REGFISCAL", "CODPOSTAL")
    ON CONFLICT ON CONSTRAINT "M3DatosFacturacion_pkey" DO UPDATE SET "RazonSocial" = EXCLUDED."RazonSocial", "RegFiscal" = EXCLUDED."RegFiscal", "CodPostal" = EXCLUDED."CodPostal", "Fecha" = now();
END $$;

-- The CFDI uses a process type's invoice may carry (the issuer's catalogue, CONFIGURACION/CFDI):
-- every use for a process invoiced (APLFE in the company's TrxsPPal), the credit notes' use for one
-- credited (APLNC).
CREATE OR REPLACE FUNCTION "getCFDIsXProceso"("IDKATIOS" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    WITH proc AS (SELECT (xpath('string(/TRXPPAL/TRX[@TRX="' || replace($2, '"', '') || '"]/@APLFE)', g."TrxsPPal"::xml))[1]::text AS fe,
                    (xpath('string(/TRXPPAL/TRX[@TRX="' || replace($2, '"', '') || '"]/@APLNC)', g."TrxsPPal"::xml))[1]::text AS nc
               FROM "M3GENERALES" g WHERE g."IdLorrinix" = $1 AND g."Nombre" = 'DEFAULT'),
    usos AS (SELECT (xpath('string(/CFDI/CODIGO)', c))[1]::text AS codigo, (xpath('string(/CFDI/DESCRIPCION)', c))[1]::text AS descripcion,
                    (xpath('string(/CONFIGURACION/FACTURAMX/UsoCFDINC)', e."XMLConfig"::xml))[1]::text AS usonc
               FROM "FEIdXEmpresa" e, unnest(xpath('/CONFIGURACION/CFDI/CFDI', e."XMLConfig"::xml)) c WHERE e."IdKatios" = $1)
    SELECT xmlelement(name "CFDIS", xmlagg(xmlelement(name "CFDI", xmlattributes(u.codigo AS "CODIGO", u.descripcion AS "DESCRIPCION")) ORDER BY u.codigo))::text
      FROM usos u, proc p
     WHERE p.fe = '1' OR (p.nc = '1' AND u.codigo = u.usonc)
    HAVING count(*) > 0
$$;

-- ============================================================ procedures: the hubs' printing and notifications
CREATE OR REPLACE FUNCTION "M3XmlNotificacionXHub"(n "M3NotificacionesXHub") RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "M3NotificacionesXHub", xmlattributes((SELECT t."Descripcion" FROM "RPTemplate" t WHERE t."IdKatios" = n."IdKatios" AND t."IdRep" = n."IdRep") AS "Descripcion",
        n."IdRep" AS "IdRep", n."IDUbicacion" AS "IDUbicacion",
        n."IdHub" AS "IdHub", n."Correr" AS "Correr", n."Tipo" AS "Tipo", n."Condiciones" AS "Condiciones", n."Data" AS "Data", n."ConfImp" AS "ConfImp"))
$$;

-- A hub's notifications (one RESPUESTA).
CREATE OR REPLACE FUNCTION "M3GetM3NotificacionesXHub"("IDKATIOS" varchar, "IdHub" varchar, "IdUbicacion" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg("M3XmlNotificacionXHub"(n) ORDER BY n."IdRep"))::text
      FROM "M3NotificacionesXHub" n WHERE n."IdKatios" = $1 AND n."IdHub" = $2 AND n."IDUbicacion" = $3
    HAVING count(*) > 0
$$;

-- One report's notification at a hub.
CREATE OR REPLACE FUNCTION "m3_get_notificacion_x_hub"("idLorrinix" varchar, "idRep" varchar, "idUbicacion" varchar, "idHub" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "M3XmlNotificacionXHub"(n)::text FROM "M3NotificacionesXHub" n
     WHERE n."IdKatios" = $1 AND n."IdRep" = $2 AND n."IDUbicacion" = $3 AND n."IdHub" = $4
$$;

-- A report's printing setup at a hub (a JSON object).
CREATE OR REPLACE FUNCTION "guardarCambiosConfiguracionImpresion"("IDKATIOS" varchar, "IDREP" varchar, "IDUBICACION" varchar, "IDHUB" varchar, "CONFIMP" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF json_typeof("CONFIMP"::json) <> 'object' THEN RAISE EXCEPTION 'La configuracion de impresion debe ser un objeto JSON'; END IF;
    UPDATE "M3NotificacionesXHub" n SET "ConfImp" = "CONFIMP"
     WHERE n."IdKatios" = "IDKATIOS" AND n."IdRep" = "IDREP" AND n."IDUbicacion" = "IDUBICACION" AND n."IdHub" = "IDHUB";
    IF NOT FOUND THEN RAISE EXCEPTION 'El reporte % no esta configurado en la caja % de la ubicacion %', "IDREP", "IDHUB", "IDUBICACION"; END IF;
END $$;

-- Tienda Norte's till prints the ticket and the cash closing; its delivered sales are mailed. Each
-- report is its template, which names it (report 1 is the promoter's statement, in 013_Motor2.sql).
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 741, '2', 'Ticket de venta (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>TicketVenta</ReportName></StiSerializer>'),
    ('DEMO', 742, '2', 'Corte de caja (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>CorteCaja</ReportName></StiSerializer>'),
    ('DEMO', 743, '2', 'Venta entregada (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>VentaEntregada</ReportName></StiSerializer>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES
    ('DEMO', '4', 741, 'Ticket de venta'), ('DEMO', '2', 742, 'Corte de caja'), ('DEMO', '3', 743, 'Correo de venta entregada')
ON CONFLICT DO NOTHING;
INSERT INTO "M3NotificacionesXHub" VALUES
    ('DEMO', '4', '2', '1', 'L', 1, '{}', NULL, '{"IMPRESORA":"TICKET","COPIAS":1,"ANCHO":80}'),
    ('DEMO', '2', '2', '1', 'L', 1, '{}', NULL, '{"IMPRESORA":"TICKET","COPIAS":2,"ANCHO":80}'),
    ('DEMO', '3', '2', '1', 'F', 2,
     '{"EstadosServer":[{"Estado":"Activo","SubEstado":"Pagado","EstadoDest":"Cerrado","SubEstadoDest":"Entregado"}]}', NULL, '{}')
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: generic table maintenance (CRUD)
-- A table's columns for the generic maintenance: NOTNULL its key (the update's WHERE), NULL the
-- others (what it sets); computed columns are left out. An unknown table answers the error.
CREATE OR REPLACE FUNCTION "CRUD_GetColumnsByTable"("Table" varchar)
RETURNS SETOF text LANGUAGE plpgsql STABLE AS $$
DECLARE t text;
BEGIN
    SELECT c.relname INTO t FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
     WHERE n.nspname = 'public' AND c.relkind = 'r' AND lower(c.relname) = lower("Table") ORDER BY c.relname = "Table" DESC LIMIT 1;
    IF t IS NULL THEN RAISE EXCEPTION 'La tabla % no existe', "Table"; END IF;
    RETURN QUERY
    SELECT xmlelement(name "RESPUESTA", xmlelement(name "COLUMNS", xmlagg(
               CASE WHEN c.clave THEN xmlelement(name "NOTNULL", xmlelement(name "field", c.column_name), xmlelement(name "type", c.data_type))
                    ELSE xmlelement(name "NULL", xmlelement(name "field", c.column_name), xmlelement(name "type", c.data_type)) END ORDER BY c.ordinal_position)))::text
      FROM (SELECT c.*, EXISTS (SELECT 1 FROM information_schema.table_constraints tc JOIN information_schema.key_column_usage k
                                   ON k.constraint_name = tc.constraint_name AND k.table_name = tc.table_name
                                 WHERE tc.table_name = t AND tc.constraint_type = 'PRIMARY KEY' AND k.column_name = c.column_name) AS clave
              FROM information_schema.columns c WHERE c.table_schema = 'public' AND c.table_name = t AND c.is_generated = 'NEVER') c;
END $$;

-- ============================================================ procedures: the journal as searched (M3Trx)
-- The journal searches take a T-SQL WHERE fragment that RNM3Trx builds from the filters, over the
-- aliases DP (the entry), PRO (its M3 process), FT (where it was worked) and PER (the person), with
-- [bracketed] and unquoted names in any case and table hints. "M3SqlFragmento" gives it to
-- PostgreSQL: hints dropped, brackets off, so that every name folds to lower case; the aliases are
-- subqueries with lower-case columns, and the tables a fragment names itself are temporary views
-- with lower-case columns ("M3VistasMinusculas").
CREATE OR REPLACE FUNCTION "M3SqlFragmento"(w text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT regexp_replace(regexp_replace(regexp_replace(coalesce(w, ''), '\s*WITH\s*\(\s*NOLOCK\s*\)', '', 'gi'), '\[([^\]]+)\]', '\1', 'g'),
                          '\mselect\s+top\s+1\s+(.*?)\s+from\s', 'select \1 from ', 'gi')
$$;

CREATE OR REPLACE FUNCTION "M3VistasMinusculas"(VARIADIC tablas text[]) RETURNS void LANGUAGE plpgsql AS $$
DECLARE t text; cols text;
BEGIN
    FOREACH t IN ARRAY tablas LOOP
        SELECT string_agg(format('%I AS %I', c.column_name, lower(c.column_name)), ', ' ORDER BY c.ordinal_position) INTO cols
          FROM information_schema.columns c WHERE c.table_schema = 'public' AND c.table_name = t;
        EXECUTE format('DROP VIEW IF EXISTS pg_temp.%I', lower(t));
        EXECUTE format('CREATE TEMP VIEW %I AS SELECT %s FROM public.%I', lower(t), cols, t);
    END LOOP;
END $$;

-- The entries (data elements) that match the filters: with the hierarchy, the parents only, each
-- with its children (HIJO); asked for the children (TRAERHIJOS), every matching entry.
CREATE OR REPLACE FUNCTION "M3_GetDiarioV2"("IDKATIOS" varchar, "WHERE" text, "TRAERHIJOS" boolean DEFAULT false, "MOSTRARJERARQUIA" boolean DEFAULT true)
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE r text;
BEGIN
    PERFORM "M3VistasMinusculas"('Diario', 'DiarioAdicionales', 'TRX');
    EXECUTE format($q$
        SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "data", xmlattributes(dp.iddiario AS "IdDiario", dp.ctivo AS "Ctivo", dp.fechadia AS "FechaDia",
                   dp.fechaefectiva AS "FechaEfectiva", dp.idtrx AS "IdTrx", t."Descripcion" AS "Trx", dp.valor AS "Valor", dp.tdoc AS "TDoc", dp.ndoc AS "NDoc",
                   dp.observacion AS "Observacion", dp.idseguimiento AS "IdSeguimiento", dp.therencia AS "THerencia", dp.tipotrx AS "TipoTRX",
                   pro.idm3 AS "IdM3", pro.tmidproceso AS "IdProceso", coalesce(ft.idubicacion::text, pro.ubic1::text) AS "Ubicacion", coalesce(ft.idhub::text, pro.idhub::text) AS "Hub"),
                   CASE WHEN $3 AND NOT $2 THEN (SELECT xmlagg(xmlelement(name "HIJO", xmlattributes(h."IdDiario" AS "IdDiario", h."IdTrx" AS "IdTrx", h."Valor" AS "Valor",
                            h."FechaDia" AS "FechaDia", h."Observacion" AS "Observacion")) ORDER BY h."IdDiario")
                       FROM "Diario" h WHERE h."IdKatios" = dp.idkatios AND h."IdSeguimiento" = dp.iddiario::text AND h."IdDiario" <> dp.iddiario) END)
               ORDER BY dp.iddiario DESC))::text
          FROM (SELECT d."IdKatios" idkatios, d."IdDiario" iddiario, d."Ctivo"::text ctivo, d."FechaDia" fechadia, d."FechaEfectiva" fechaefectiva, d."IdTrx" idtrx,
                       d."Valor" valor, d."TDoc" tdoc, d."NDoc" ndoc, d."Observacion" observacion, d."IdSeguimiento" idseguimiento, d."THerencia" therencia,
                       d."TipoTrx" tipotrx, d."Dato1" dato1, d."Dato2" dato2, d."Memo" memo FROM "Diario" d) dp
          LEFT JOIN "TRX" t ON t."IdKatios" = dp.idkatios AND t."IdTrx" = dp.idtrx
          LEFT JOIN LATERAL (SELECT p."IdM3" idm3, p."TMIdProceso" tmidproceso, p."Ubic1" ubic1, p."IDHub" idhub, p."NDoc" ndoc, p."TDoc" tdoc FROM "M3Procesos" p
                              WHERE p."IdKatios" = dp.idkatios AND (p."IDDiario" = dp.iddiario::text OR p."IDDiario" = dp.idseguimiento) LIMIT 1) pro ON true
          LEFT JOIN LATERAL (SELECT f."IdUbic" idubicacion, f."IdHub" idhub FROM "M3FTrabajo" f WHERE f."IdKatios" = dp.idkatios AND f."IdM3" = pro.idm3 AND f."TMIdProceso" = pro.tmidproceso) ft ON true
          LEFT JOIN LATERAL (SELECT n."Nombres" nombres FROM "Personas" n WHERE n."IdKatios" = dp.idkatios AND n."NDoc"::text = dp.ndoc LIMIT 1) per ON true
         WHERE dp.idkatios = $1 %1$s %2$s
        HAVING count(*) > 0 $q$,
        CASE WHEN "MOSTRARJERARQUIA" AND NOT "TRAERHIJOS" THEN $w$AND coalesce(dp.idseguimiento, '0') IN ('0', '')$w$ ELSE '' END, "M3SqlFragmento"("WHERE"))
        INTO r USING "IDKATIOS", "TRAERHIJOS", "MOSTRARJERARQUIA";
    IF r IS NOT NULL THEN RETURN NEXT r; END IF;
END $$;

CREATE OR REPLACE FUNCTION "M3_GetDiario"("IDKATIOS" varchar, "WHERE" text, "TRAERHIJOS" boolean DEFAULT false, "MOSTRARJERARQUIA" boolean DEFAULT true)
RETURNS SETOF text LANGUAGE sql AS $$ SELECT "M3_GetDiarioV2"($1, $2, $3, $4) $$;

-- The last TOP entries (Diario elements) that match the filters, newest first.
CREATE OR REPLACE FUNCTION "m3_getDiarioTrx"("IDKATIOS" varchar, "TOP" varchar, "WHERE" text)
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE r text;
BEGIN
    PERFORM "M3VistasMinusculas"('Diario', 'DiarioAdicionales', 'TRX');
    EXECUTE format($q$
        SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "Diario", xmlattributes(x.iddiario AS "IdDiario", x.ctivo AS "Ctivo", x.fechadia AS "FechaDia",
                   x.idtrx AS "IdTrx", x.trx AS "Trx", x.valor AS "Valor", x.ndoc AS "NDoc", x.observacion AS "Observacion", x.idseguimiento AS "IdSeguimiento")) ORDER BY x.iddiario DESC))::text
          FROM (SELECT dp.*, t."Descripcion" trx
                  FROM (SELECT d."IdKatios" idkatios, d."IdDiario" iddiario, d."Ctivo"::text ctivo, d."FechaDia" fechadia, d."FechaEfectiva" fechaefectiva, d."IdTrx" idtrx,
                               d."Valor" valor, d."TDoc" tdoc, d."NDoc" ndoc, d."Observacion" observacion, d."IdSeguimiento" idseguimiento FROM "Diario" d) dp
                  LEFT JOIN "TRX" t ON t."IdKatios" = dp.idkatios AND t."IdTrx" = dp.idtrx
                 WHERE dp.idkatios = $1 %1$s ORDER BY dp.iddiario DESC LIMIT $2) x
        HAVING count(*) > 0 $q$, "M3SqlFragmento"("WHERE"))
        INTO r USING "IDKATIOS", CASE WHEN "TOP" ~ '^[0-9]+$' THEN "TOP"::integer ELSE 50 END;
    IF r IS NOT NULL THEN RETURN NEXT r; END IF;
END $$;

-- The company's transaction types, for the journal's search (TIPOS elements).
CREATE OR REPLACE FUNCTION "M3_GETINFOTRX"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "TIPOS", xmlattributes(t."IdTrx" AS "IdTrx", t."Descripcion" AS "Descripcion"))::text, '' ORDER BY t."IdTrx")
      FROM "TRX" t WHERE t."IdKatios" = $1
    HAVING count(*) > 0
$$;

-- DEMO searches its journal with the second version (the process and where it was worked).
INSERT INTO "KatiosM3" VALUES ('DEMO', 'VDIARIO', '2') ON CONFLICT DO NOTHING;

-- ============================================================ procedures: the processes' board (ProcesosM3)
-- The activities of a location, each with its process types and how many of them are open there
-- (ACTIVIDADES/PROCESO); QUERYDYN narrows the processes (RNProcesoM3 writes "AND M3P.NDOC IN (...)",
-- M3P the process with lower-case columns); a profile (NOMPERFIL) sees the process types its
-- ProcesosXPerfil rows give it.
CREATE OR REPLACE FUNCTION "M3Get_ActividadesYProcesos"("IDKATIOS" varchar, "IDUBICACION" varchar, "QUERYDYN" text DEFAULT '', "NOMPERFIL" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE r text;
BEGIN
    EXECUTE format($q$
        SELECT string_agg(xmlelement(name "ACTIVIDADES", xmlattributes(a.id AS "IdActividad", a.actividad AS "Actividad"), a.procesos)::text, '' ORDER BY a.id)
          FROM (SELECT ap."IdActividad" id, ap."Actividad" actividad,
                       xmlagg(xmlelement(name "PROCESO", xmlattributes(ap."IdProceso" AS "IdProceso", ap."Nombre" AS "Nombre",
                           (SELECT count(*) FROM (SELECT p."IdKatios" idkatios, p."IdM3" idm3, p."TMIdProceso" tmidproceso, p."NDoc" ndoc, p."TDoc" tdoc, p."Ubic1" ubic1,
                                                         p."IDHub" idhub, p."ValorNeto" valorneto FROM "M3Procesos" p) m3p
                              JOIN "TProcesos" t ON t."IDKatios" = m3p.idkatios AND t."IDProceso" = m3p.tmidproceso AND t."Ctivo" = m3p.idm3
                             WHERE m3p.idkatios = ap."IdLorrinix" AND m3p.tmidproceso = ap."IdProceso" AND m3p.ubic1::text = $2
                               AND coalesce(t."EstadoGeneral", '') NOT IN ('TERMINADO', 'REVERSADO') AND t."Estado" <> 'Cerrado' %1$s) AS "Abiertos")) ORDER BY ap."Orden") procesos
                  FROM "M3TActividadesProcesos" ap
                 WHERE ap."IdLorrinix" = $1
                   AND (coalesce($3, '') = '' OR EXISTS (SELECT 1 FROM "ProcesosXPerfil" x WHERE x."IdKatios" = ap."IdLorrinix" AND x."NomPerfil" = $3 AND x."IdProceso" = ap."IdProceso"))
                 GROUP BY 1, 2) a
        HAVING count(*) > 0 $q$, "M3SqlFragmento"("QUERYDYN")) INTO r USING "IDKATIOS", "IDUBICACION", "NOMPERFIL";
    IF r IS NOT NULL THEN RETURN NEXT r; END IF;
END $$;

-- A process type's sub-states at a location with the processes in each (SUBESTADOS/PROCESO);
-- QUERYDYN narrows them by where they are worked (FT: "AND FT.IDHUB='1'").
CREATE OR REPLACE FUNCTION "M3Get_M3ProcesosByIdProceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDUBICACION" varchar, "QUERYDYN" text DEFAULT '', "NOMPERFIL" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE r text;
BEGIN
    EXECUTE format($q$
        SELECT string_agg(xmlelement(name "SUBESTADOS", xmlattributes(x.estado AS "Estado", x.subestado AS "SubEstado", x.n AS "Cantidad"), x.procesos)::text, '' ORDER BY x.estado, x.subestado)
          FROM (SELECT t."Estado" estado, t."SubEstado" subestado, count(*) n,
                       xmlagg(xmlelement(name "PROCESO", xmlattributes(m3p.idm3 AS "IdM3", m3p.fecha AS "Fecha", m3p.tdoc AS "TDoc", m3p.ndoc AS "NDoc", m3p.valorneto AS "ValorNeto",
                           ft.idhub AS "Hub")) ORDER BY m3p.idm3) procesos
                  FROM (SELECT p."IdKatios" idkatios, p."IdM3" idm3, p."TMIdProceso" tmidproceso, p."Fecha" fecha, p."NDoc" ndoc, p."TDoc" tdoc, p."Ubic1" ubic1, p."ValorNeto" valorneto
                          FROM "M3Procesos" p) m3p
                  JOIN "TProcesos" t ON t."IDKatios" = m3p.idkatios AND t."IDProceso" = m3p.tmidproceso AND t."Ctivo" = m3p.idm3
                  LEFT JOIN (SELECT f."IdKatios" idkatios, f."IdM3" idm3, f."TMIdProceso" tmidproceso, f."IdUbic"::text idubicacion, f."IdHub"::text idhub FROM "M3FTrabajo" f) ft
                    ON ft.idkatios = m3p.idkatios AND ft.idm3 = m3p.idm3 AND ft.tmidproceso = m3p.tmidproceso
                 WHERE m3p.idkatios = $1 AND m3p.tmidproceso = $2 AND coalesce(ft.idubicacion, m3p.ubic1::text) = $3 %1$s
                   AND (coalesce($4, '') = '' OR EXISTS (SELECT 1 FROM "ProcesosXPerfil" x WHERE x."IdKatios" = m3p.idkatios AND x."NomPerfil" = $4 AND x."IdProceso" = m3p.tmidproceso))
                 GROUP BY 1, 2) x
        HAVING count(*) > 0 $q$, "M3SqlFragmento"("QUERYDYN")) INTO r USING "IDKATIOS", "IDPROCESO", "IDUBICACION", "NOMPERFIL";
    IF r IS NOT NULL THEN RETURN NEXT r; END IF;
END $$;

-- The store's cashier profile works the sale ticket.
INSERT INTO "ProcesosXPerfil" ("IdKatios", "NomPerfil", "IdProceso", "EstOrigen", "SubEstOrigen", "EstDestino", "SubEstDestino", "Accion") VALUES
    ('DEMO', 'CAJERO', 'TicketVenta', '', '', 'Activo', 'Venta', 'VEN_REG'),
    ('DEMO', 'CAJERO', 'TicketVenta', 'Activo', 'Venta', 'Activo', 'Pagado', 'PAG')
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: tickets recorded offline
-- The outcome of an offline ticket's replay (the last one counts).
CREATE OR REPLACE FUNCTION "M3_ADDPROCESO_OFFLINE"("iIdLorrinix" varchar, "iIdM3" varchar, "iIDProceso" varchar, "iFechaSYNC" varchar, "iProcesada" varchar, "iMSJError" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3ProcOffline" VALUES ($1, $2, $3, $4::timestamp, $5::integer, nullif($6, ''))
    ON CONFLICT ("IdKatios", "IdM3", "IDProceso") DO UPDATE SET "FechaSYNC" = EXCLUDED."FechaSYNC", "Procesada" = EXCLUDED."Procesada", "MSJError" = EXCLUDED."MSJError"
    RETURNING NULL::text
$$;

-- The tickets replayed from offline between two days, whole (M3P), with their current state.
CREATE OR REPLACE FUNCTION "M3_GetProcesosOffLine"("IDKATIOS" varchar, "FECHAINI" date, "FECHAFIN" date)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg("M3XmlProceso"(o."IdKatios", o."IdM3", o."IDProceso")::text, '' ORDER BY o."FechaSYNC", o."IdM3")
      FROM "M3ProcOffline" o
     WHERE o."IdKatios" = $1 AND o."FechaSYNC" >= $2 AND o."FechaSYNC" < $3 AND o."Procesada" = 1
       AND EXISTS (SELECT 1 FROM "M3Procesos" p WHERE p."IdKatios" = o."IdKatios" AND p."IdM3" = o."IdM3" AND p."TMIdProceso" = o."IDProceso")
    HAVING count(*) > 0
$$;

-- The offline queue of the second version (company VE): a ticket's replay, its dates, state and file.
CREATE OR REPLACE FUNCTION "M3_ADDPROCESO_OFFLINEV2"("iIdLorrinix" varchar, "iIdM3" varchar, "iIDProceso" varchar, "fechaIni" varchar, "iProcesada" varchar,
    "iMSJError" varchar, "archivo" varchar, "iFechaSYNC" varchar DEFAULT NULL, "fechaFin" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3ProcOffline2" VALUES ("iIdLorrinix", "iIdM3", "iIDProceso", "fechaIni"::timestamp, "iFechaSYNC"::timestamp, "fechaFin"::timestamp,
        coalesce("iProcesada", '0'), nullif("iMSJError", ''), nullif("archivo", ''))
    ON CONFLICT ("IdKatios", "IdM3", "IDProceso") DO UPDATE SET "FechaSYNC" = coalesce(EXCLUDED."FechaSYNC", "M3ProcOffline2"."FechaSYNC"),
        "FechaFin" = coalesce(EXCLUDED."FechaFin", "M3ProcOffline2"."FechaFin"), "Procesada" = EXCLUDED."Procesada", "MSJError" = EXCLUDED."MSJError",
        "Archivo" = coalesce(EXCLUDED."Archivo", "M3ProcOffline2"."Archivo")
    RETURNING NULL::text
$$;

CREATE OR REPLACE FUNCTION "M3_GETPROCESO_OFFLINEV2"("iIdLorrinix" varchar, "iIdM3" varchar, "iIDProceso" varchar)
RETURNS SETOF "M3ProcOffline2" LANGUAGE sql STABLE AS $$
    SELECT * FROM "M3ProcOffline2" o WHERE o."IdKatios" = "iIdLorrinix" AND o."IdM3" = "iIdM3" AND o."IDProceso" = "iIDProceso"
$$;

CREATE OR REPLACE FUNCTION "M3_ADDPROCESO_SALDOS"("iIdLorrinix" varchar, "iIdM3" varchar, "iIDProceso" varchar, "fechaIni" varchar, "iProcesada" varchar,
    "iMSJError" varchar, "fechaFin" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql AS $$
    INSERT INTO "M3ProcSaldos" VALUES ("iIdLorrinix", "iIdM3", "iIDProceso", "fechaIni"::timestamp, "fechaFin"::timestamp, coalesce("iProcesada", '0'), nullif("iMSJError", ''))
    ON CONFLICT ("IdKatios", "IdM3", "IDProceso") DO UPDATE SET "FechaIni" = EXCLUDED."FechaIni", "FechaFin" = EXCLUDED."FechaFin",
        "Procesada" = EXCLUDED."Procesada", "MSJError" = EXCLUDED."MSJError"
    RETURNING NULL::text
$$;

-- ============================================================ procedures: the hubs' cash and notifications
-- What a location's hub took today in one payment form (its TIPO in the form's configuration, or
-- its name; net of change): m3d with VALOR and the journal of the last process paid so (IDDIARIO).
CREATE OR REPLACE FUNCTION "M3_GETVALORPAGADOBYFPAGO"("IDKATIOS" varchar, "ubicacion" varchar, "hub" varchar, "TIPOPago" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "m3d", xmlattributes(sum(f."Valor"::numeric - coalesce(f."ValCambio", 0)) AS "VALOR",
               (array_agg(p."IDDiario" ORDER BY p."Fecha" DESC))[1] AS "IDDIARIO"))::text
      FROM "M3PEncFP" f JOIN "M3Procesos" p ON p."IdKatios" = f."IdKatios" AND p."IdM3" = f."IdM3" AND p."TMIdProceso" = f."TMIdProceso"
      JOIN "M3FormasPago" fp ON fp."IdKatios" = f."IdKatios" AND fp."ID" = f."IdTipoPago"
     WHERE f."IdKatios" = "IDKATIOS" AND p."Ubic1" = "ubicacion" AND p."IDHub" = "hub" AND p."Fecha"::date = current_date
       AND coalesce(f."Estado", '') <> 'REVERSADO' AND f."Valor" ~ '^-?[0-9]+(\.[0-9]+)?$'
       AND upper("TIPOPago") IN (upper(fp."Nombre"), upper(CASE WHEN fp."Configuracion" LIKE '{%' THEN fp."Configuracion"::json->>'TIPO' END))
    HAVING count(*) > 0
$$;

-- After a payment: how much more cash the hub may hold (its EFECTIVOMAX less its base and today's
-- cash); negative when the till holds too much. A hub without EFECTIVOMAX answers 0.
CREATE OR REPLACE FUNCTION "validarEfectivoEnCaja"("IDKATIOS" varchar, "UBICACION" varchar, "HUB" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", coalesce((CASE WHEN h."Configuracion" LIKE '{%' THEN h."Configuracion"::json->>'EFECTIVOMAX' END)::numeric - h."Base"
               - coalesce((SELECT (xpath('/m3d/@VALOR', v::xml))[1]::text::numeric FROM "M3_GETVALORPAGADOBYFPAGO"("IDKATIOS", "UBICACION", "HUB", 'EFECTIVO') v), 0), 0))::text
      FROM (SELECT 1) one LEFT JOIN "M3Hubs" h ON h."IdKatios" = "IDKATIOS" AND h."IDUbicacion" = "UBICACION" AND h."IdHub" = "HUB"
$$;

-- The hubs' day: per location and hub, the processes of the day, their value and what was paid.
CREATE OR REPLACE FUNCTION "m3_get_resumen_hub_dia"("IDKATIOS" varchar, "FECHADIARIO" date)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT string_agg(xmlelement(name "RESUMEN", xmlattributes(x."Ubic1" AS "IDUbicacion", x."IDHub" AS "IdHub", x.n AS "Procesos", x.v AS "Valor", x.pg AS "Pagado"))::text, ''
               ORDER BY x."Ubic1", x."IDHub")
      FROM (SELECT p."Ubic1", p."IDHub", count(*) n, sum(p."ValorNeto") v,
                   sum((SELECT sum(f."Valor"::numeric - coalesce(f."ValCambio", 0)) FROM "M3PEncFP" f WHERE f."IdKatios" = p."IdKatios" AND f."IdM3" = p."IdM3"
                           AND f."TMIdProceso" = p."TMIdProceso" AND coalesce(f."Estado", '') <> 'REVERSADO' AND f."Valor" ~ '^-?[0-9]+(\.[0-9]+)?$')) pg
              FROM "M3Procesos" p WHERE p."IdKatios" = "IDKATIOS" AND p."Fecha"::date = "FECHADIARIO" GROUP BY 1, 2) x
    HAVING count(*) > 0
$$;

-- A validation key's notification setup as RESPUESTA/XmlConfig (none: an empty RESPUESTA).
CREATE OR REPLACE FUNCTION "m3GetNotificacionConfig"("IDKATIOS" varchar, "CLAVEVALIDACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "XmlConfig", xmlparse(content c."XmlConfig")) FROM "M3NotificacionConfig" c
      WHERE c."IdKatios" = "IDKATIOS" AND c."ClaveValidacion" = "CLAVEVALIDACION"))::text
$$;

-- The contacts of one type (PContacto.Tipo: MAIL ...) of the active users of some profiles (a comma
-- list), as RESPUESTA/CONTACTO: at a location (their office) and a hub (the one they have open)
-- unless '*'.
CREATE OR REPLACE FUNCTION "getDatosFromPerfiles"("IDKATIOS" varchar, "TIPOCONTACTO" varchar, "PERFILES" varchar, "IDUBICACION" varchar, "IDHUB" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "CONTACTO", xmlattributes(c."Valor" AS "VALOR", u."TDoc" AS "TDOC", u."NDoc" AS "NDOC"))
               ORDER BY u."NDoc", c."IdContacto")
      FROM "UsuariosSistema" u JOIN "PContacto" c ON c."IdKatios" = u."IdKatios" AND c."TDoc" = u."TDoc" AND c."NDoc" = u."NDoc" AND upper(c."Tipo") = upper("TIPOCONTACTO")
     WHERE u."IdKatios" = "IDKATIOS" AND u."Estado" = 1 AND u."NomPerfil" = ANY (string_to_array(replace("PERFILES", ' ', ''), ','))
       AND (coalesce("IDUBICACION", '*') IN ('*', '') OR u."Oficina"::text = "IDUBICACION")
       AND (coalesce("IDHUB", '*') IN ('*', '') OR EXISTS (SELECT 1 FROM "M3Hubs" h WHERE h."IdKatios" = u."IdKatios" AND h."IdHub" = "IDHUB"
            AND h."TdocActivo" = u."TDoc" AND h."NdocActivo" = u."NDoc" AND coalesce("IDUBICACION", '*') IN ('*', '', h."IDUbicacion")))))::text
$$;

-- ============================================================ procedures: retakes, role reversal, cleanup
-- MARCARRETOMA: the process that retook another with the button (IDM3RETOMO) keeps which one it
-- retook (IdM3Retomado, read by getIdM3ByIdM3Retomado); answers the retaken process.
CREATE OR REPLACE FUNCTION "marcarRetomaBtn"("IDKATIOS" varchar, "IDM3" varchar, "IDM3RETOMO" varchar)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "M3Procesos" p WHERE p."IdKatios" = "IDKATIOS" AND p."IdM3" = "IDM3") THEN
        RAISE EXCEPTION 'El proceso retomado % no existe', "IDM3";
    END IF;
    INSERT INTO "M3PDinamicas" SELECT p."IdKatios", p."IdM3", p."TMIdProceso", 'IdM3Retomado', "IDM3" FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND p."IdM3" = "IDM3RETOMO"
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "Nombre") DO UPDATE SET "Valor" = EXCLUDED."Valor";
    RETURN QUERY SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3P", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "TMIdProceso"))))::text
      FROM "M3Procesos" p WHERE p."IdKatios" = "IDKATIOS" AND p."IdM3" = "IDM3";
END $$;

-- Reversal of CAMBIARROL: the person loses the role the process gave (crearRolPersona gives one only
-- to a person without any) and its attributes.
CREATE OR REPLACE FUNCTION "reversarRol"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    DELETE FROM "PerXTipoAdicionales" a WHERE a."IdKatios" = "IDKATIOS" AND a."TDoc" = "TDOC" AND a."NDoc" = "NDOC";
    DELETE FROM "PerXTipo" t WHERE t."IdKatios" = "IDKATIOS" AND t."TDoc" = "TDOC" AND t."NDoc" = "NDOC" RETURNING NULL::text
$$;

-- The items of a process (every process type of the IdM3), their details and taxes, are removed.
CREATE OR REPLACE FUNCTION "M3DELPRDSTRX"("IDKATIOS" varchar, "IDM3" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    DELETE FROM "M3PImpuestos" i WHERE i."IdKatios" = "IDKATIOS" AND i."IdM3" = "IDM3";
    DELETE FROM "M3PDetalleItems" d WHERE d."IdKatios" = "IDKATIOS" AND d."IdM3" = "IDM3";
    DELETE FROM "M3PEncItems" e WHERE e."IdKatios" = "IDKATIOS" AND e."IdM3" = "IDM3" RETURNING NULL::text
$$;

-- The dynamic captures of every process, grouped by process: RESPUESTA/PROCESO/M3DinXP.
CREATE OR REPLACE FUNCTION "M3_GetDinamByProcesosGroup"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlagg(xmlelement(name "PROCESO", xmlattributes(x."IdProceso" AS "IdProceso"), x.d::xml) ORDER BY x."IdProceso")
      FROM (SELECT DISTINCT d."IdProceso", "m3_get_data_capt_dinam"("IDKATIOS", d."IdProceso") AS d FROM "M3DinXProcesos" d WHERE d."IdKatios" = "IDKATIOS") x))::text
$$;

-- ============================================================ procedures: the physical inventory sheet
-- The sheet of a physical count (PATHFILE: its file, then the run's @-separated settings): lines
-- SKU;Lote;Cantidad (or comma-separated); a line whose count is not a number (a heading) is skipped.
CREATE OR REPLACE FUNCTION "M3LineasPlanilla"(ppath varchar)
RETURNS TABLE (sku varchar, lote varchar, cantidad numeric) LANGUAGE sql STABLE AS $$
    SELECT trim(f[1]), coalesce(nullif(trim(f[2]), ''), '1'), trim(f[3])::numeric
      FROM regexp_split_to_table(pg_read_file(split_part(ppath, '@', 1)), '\r?\n') l, regexp_split_to_array(l, '[;,\t]') f
     WHERE trim(coalesce(f[3], '')) ~ '^-?[0-9]+(\.[0-9]+)?$'
$$;

-- The adjustment of a count at a location, as M3ENC with its CANTIDAD: what each counted item lacks
-- or has over its stock (the balance concept TIPOSALDO); with APLTOTAL 1 the count is the whole
-- stock, so what is in stock and not counted goes to zero; only the products whose additional
-- attribute FILTROADICATRIBUTO is FILTROADICVALOR, when one is given.
CREATE OR REPLACE FUNCTION "getM3EncFromFile"("IDKATIOS" varchar, "PATHFILE" varchar, "UBICACION" varchar, "APLTOTAL" varchar, "FILTROADICATRIBUTO" varchar,
    "FILTROADICVALOR" varchar, "TIPOSALDO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    WITH c AS (SELECT sku, lote, sum(cantidad) n FROM "M3LineasPlanilla"("PATHFILE") GROUP BY 1, 2),
         s AS (SELECT s."Item" sku, s."Lote" lote, s."Valor"::numeric n FROM "M3SaldosItemUb" s WHERE s."IdKatios" = "IDKATIOS" AND s."Ubicacion" = "UBICACION"
                  AND s."Concepto" = coalesce(nullif("TIPOSALDO", ''), 'CANTIDAD') AND s."Valor" ~ '^-?[0-9]+(\.[0-9]+)?$'),
         a AS (SELECT coalesce(c.sku, s.sku) sku, coalesce(c.lote, s.lote) lote, coalesce(c.n, 0) - coalesce(s.n, 0) n
                 FROM c FULL JOIN s ON s.sku = c.sku AND s.lote = c.lote WHERE c.sku IS NOT NULL OR "APLTOTAL" = '1')
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3ENC", xmlattributes(a.sku AS "IdProducto", a.lote AS "Lote", 0 AS "ID", coalesce(g."NOMBRE1", a.sku) AS "Nombre"),
               xmlelement(name "M3DET", xmlattributes('CANTIDAD' AS "NombreConcepto", a.n::text AS "Valor"))) ORDER BY a.sku, a.lote))::text
      FROM a LEFT JOIN "M3PRDGENERAL" g ON g."IdKatios" = "IDKATIOS" AND g."SKU" = a.sku AND g."Lote" = a.lote
     WHERE a.n <> 0 AND (coalesce("FILTROADICATRIBUTO", '') IN ('', '0') OR EXISTS (SELECT 1 FROM "M3PGenAdicionales" x WHERE x."IdKatios" = "IDKATIOS"
            AND x."SKU" = a.sku AND x."Atributo" = "FILTROADICATRIBUTO" AND x."Valor" = "FILTROADICVALOR"))
    HAVING count(*) > 0
$$;

-- The same for a count dated FECHA (the run keeps the date as FAPLICADA); the stock compared is today's.
CREATE OR REPLACE FUNCTION "getM3EncFromFileWithFecha"("IDKATIOS" varchar, "PATHFILE" varchar, "UBICACION" varchar, "FECHA" varchar, "APLTOTAL" varchar,
    "FILTROADICATRIBUTO" varchar, "FILTROADICVALOR" varchar, "TIPOSALDO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT "getM3EncFromFile"("IDKATIOS", "PATHFILE", "UBICACION", "APLTOTAL", "FILTROADICATRIBUTO", "FILTROADICVALOR", "TIPOSALDO")
$$;

-- A retaken count: the sheet's counts as they are, as M3ENC with its CANTIDAD.
CREATE OR REPLACE FUNCTION "getM3EncFromFileWithoutCP"("IDKATIOS" varchar, "PATHFILE" varchar, "UBICACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3ENC", xmlattributes(c.sku AS "IdProducto", c.lote AS "Lote", 0 AS "ID", coalesce(g."NOMBRE1", c.sku) AS "Nombre"),
               xmlelement(name "M3DET", xmlattributes('CANTIDAD' AS "NombreConcepto", c.n::text AS "Valor"))) ORDER BY c.sku, c.lote))::text
      FROM (SELECT sku, lote, sum(cantidad) n FROM "M3LineasPlanilla"("PATHFILE") GROUP BY 1, 2) c
      LEFT JOIN "M3PRDGENERAL" g ON g."IdKatios" = "IDKATIOS" AND g."SKU" = c.sku AND g."Lote" = c.lote
    HAVING count(*) > 0
$$;

-- Two of the demo sales were sold on credit: each names its loan (getM3ProcesosPorCredito, getM3ProcesoByIdPrestamo).
INSERT INTO "M3PDinamicas" VALUES ('DEMO', 'DEMO-V1', 'VENTA', 'IdPrestamo', '990001'), ('DEMO', 'DEMO-V2', 'VENTA', 'IdPrestamo', '990002') ON CONFLICT DO NOTHING;


-- A carrier's delivery notice (cambioDeEstadoExterno with the template M3EXT, JSON
-- {"guias": [{"referencia": <IdM3>, ...}]}): each ticket named is loaded from the database and
-- moved from paid to delivered.
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 720, 'IMPORTAR', 'Aviso de entrega de paqueteria (json)',
     '<PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>1</LineaInicialInformacion>'
     '<TipoArchivo>json</TipoArchivo><TipoProcesoaRealizar>CAMBIOESTADO</TipoProcesoaRealizar><PrefijoGeneracion>EXT</PrefijoGeneracion><GetProcesoBD>TRUE</GetProcesoBD></CONFIG>'
     '<PLANTILLA><NODOS><NODO NOMBREELEMENTO="M3P" ARRAYROOT="guias"><ATRIBUTOS>'
     '<ATR NOMBREELEMENTO="IdM3" VALOR="referencia"/><ATR NOMBREELEMENTO="TMIdProceso" FIJO="TicketVenta"/>'
     '<ATR NOMBREELEMENTO="EstadoAnt" FIJO="Activo"/><ATR NOMBREELEMENTO="SubEstadoAnt" FIJO="Pagado"/>'
     '<ATR NOMBREELEMENTO="EstadoDes" FIJO="Cerrado"/><ATR NOMBREELEMENTO="SubEstadoDes" FIJO="Entregado"/>'
     '</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', 'M3EXT', 720, 'Entregas avisadas por la paqueteria')
ON CONFLICT DO NOTHING;

-- The steps an outside change takes when the process matrix has no row for it (getEstadosXPasos):
-- by process and Id '<SubEstadoAnt>_<SubEstadoDes>', Estados is {"Estados": [{"EstOrigen",
-- "SubEstOrigen", "EstDestino", "SubEstDestino"}, ...]}, each step a change the matrix holds.
CREATE TABLE IF NOT EXISTS "M3EstadosXPasos" (
    "IdKatios"  varchar(20)  NOT NULL,
    "IdProceso" varchar(50)  NOT NULL,
    "Id"        varchar(101) NOT NULL,
    "Estados"   text         NOT NULL,
    PRIMARY KEY ("IdKatios", "IdProceso", "Id")
);
-- A sold ticket that the carrier delivers and collects (template M3EXTCE, the JSON of M3EXT) is
-- paid, then delivered.
INSERT INTO "M3EstadosXPasos" VALUES
    ('DEMO', 'TicketVenta', 'Venta_Entregado', '{"Estados":[{"EstOrigen":"Activo","SubEstOrigen":"Venta","EstDestino":"Activo","SubEstDestino":"Pagado"},' ||
     '{"EstOrigen":"Activo","SubEstOrigen":"Pagado","EstDestino":"Cerrado","SubEstDestino":"Entregado"}]}')
ON CONFLICT DO NOTHING;
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 721, 'IMPORTAR', 'Aviso de entrega contra entrega de paqueteria (json)',
     '<PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>1</LineaInicialInformacion>'
     '<TipoArchivo>json</TipoArchivo><TipoProcesoaRealizar>CAMBIOESTADO</TipoProcesoaRealizar><PrefijoGeneracion>EXT</PrefijoGeneracion><GetProcesoBD>TRUE</GetProcesoBD></CONFIG>'
     '<PLANTILLA><NODOS><NODO NOMBREELEMENTO="M3P" ARRAYROOT="guias"><ATRIBUTOS>'
     '<ATR NOMBREELEMENTO="IdM3" VALOR="referencia"/><ATR NOMBREELEMENTO="TMIdProceso" FIJO="TicketVenta"/>'
     '<ATR NOMBREELEMENTO="EstadoAnt" FIJO="Activo"/><ATR NOMBREELEMENTO="SubEstadoAnt" FIJO="Venta"/>'
     '<ATR NOMBREELEMENTO="EstadoDes" FIJO="Cerrado"/><ATR NOMBREELEMENTO="SubEstadoDes" FIJO="Entregado"/>'
     '</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', 'M3EXTCE', 721, 'Entregas contra entrega avisadas por la paqueteria')
ON CONFLICT DO NOTHING;

-- ============================================================ procedures: the location's closing adjustment
-- The items a location closes with in negative stock, as the lines of an adjustment (M3ENC with
-- its CANTIDAD, what brings each back to zero).
CREATE OR REPLACE FUNCTION "getM3EncFromNegativosUbi"("IDKATIOS" varchar, "UBICACION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3ENC", xmlattributes(s."Item" AS "IdProducto", s."Lote" AS "Lote", 0 AS "ID",
               coalesce(g."NOMBRE1", s."Item") AS "Nombre"),
               xmlelement(name "M3DET", xmlattributes('CANTIDAD' AS "NombreConcepto", (-s."Valor"::numeric)::text AS "Valor"))) ORDER BY s."Item", s."Lote"))::text
      FROM "M3SaldosItemUb" s LEFT JOIN "M3PRDGENERAL" g ON g."IdKatios" = s."IdKatios" AND g."SKU" = s."Item" AND g."Lote" = s."Lote"
     WHERE s."IdKatios" = $1 AND s."Ubicacion" = $2 AND s."Concepto" = 'CANTIDAD' AND s."Valor" ~ '^-[0-9.]+$' AND s."Valor"::numeric < 0
    HAVING count(*) > 0
$$;

-- The closing adjustment (AjusteCierre): registered with its lines, which put the missing units
-- back in stock, then finished.
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'AjusteCierre', '', '', 'Activo', 'Registro', 'PROCESO', 'VEN_REG_AJU', '3034'),
    ('DEMO', 'AjusteCierre', 'Activo', 'Registro', 'Terminado', 'Finalizar', 'TERMINADO', 'FIN', '3034')
ON CONFLICT DO NOTHING;
-- (VEN_REG_AJU: registered as REG, its lines posted as a sale's are, VEN, by its own rule.)
INSERT INTO "M3TrxProcesamiento" VALUES ('DEMO', 2, 'VEN_REG_AJU', 'CANTIDAD', 'M3SALDOSITEMUB', '+', '@CANTIDAD') ON CONFLICT DO NOTHING;

-- ============================================================ the web order: actions that call the other apps
-- An order placed on the web store (PedidoWeb) takes its items from stock and tells the store's
-- staff (ServGenerales' messaging: a push notification, WHNOTIFICACION); once the staff has seen
-- it (Visto) the notification is marked read through ServGenerales' procedure gateway
-- (marcarLeidoNotificacion, WHNOTIFNHUBEX). Both reach the apps at the URLHub setting, for the
-- company that the code names there: FF (QSM for the accounting export), a company of this database.
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('FF', 'FF', '900000003', 'sistema'), ('QSM', 'QSM', '900000004', 'sistema')
ON CONFLICT DO NOTHING;
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'PedidoWeb', '', '', 'Activo', 'Pedido', 'PROCESO', 'VEN_REG', '3035'),
    ('DEMO', 'PedidoWeb', 'Activo', 'Pedido', 'Activo', 'Visto', 'PROCESO', 'WHNOTIFNHUBEX', '3035')
ON CONFLICT DO NOTHING;
INSERT INTO "TAccionesProceso" VALUES
    ('DEMO', 5, 'PedidoWeb', '', '', 'Activo', 'Pedido', 'VEN_REG'),
    ('DEMO', 6, 'PedidoWeb', '', '', 'Activo', 'Pedido', 'WHNOTIFICACION')
ON CONFLICT DO NOTHING;

-- The staff notifications that mention a process (MSG, a LIKE pattern: %<IdM3>%) are marked read.
CREATE OR REPLACE FUNCTION "marcarLeidoNotificacion"("IdKatios" varchar, "MSG" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY UPDATE "Notificaciones" n SET "Estado" = 'LEIDO'
     WHERE n."IdKatios" = $1 AND n."Msg" LIKE $2 AND coalesce(n."Estado", '') <> 'LEIDO'
    RETURNING xmlelement(name "NOTIFICACION", xmlattributes(n."IdNotificacion" AS "IdNotificacion", n."Estado" AS "Estado"));
END $$;
