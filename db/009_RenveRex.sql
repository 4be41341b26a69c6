-- ===================================================================================================
-- Loans (prestamos): the journal (Diario) and its transaction codes with their counters, the
-- processes and their state matrix, products, usury rates, applications, loans and their plans.
-- Callers: RenveRex (Caja, Movimiento, RNProceso, PRSTSM, FRNKatios), WE8Generales (RNDiario,
-- RNGeneral), Prestamos, and Motor2, CausacionMX, Contable and WE7Fachada over the same tables.
-- A table's company key is IdKatios; where the code also reads it as IdLorrinix, that column is
-- the same value (kept equal by the trigger of db/005_WE8Persistencia.sql).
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
    "Tipo"            varchar(30) NOT NULL, -- FRNKatios.trx_Lista, TiposTRX, trxbyId (ServGenerales' journal): the transaction's kind
    "PIN1"            varchar(50),    -- trx_Lista: the transaction's definition read by the journal screens
    "PIN2"            varchar(50),
    "PIN3"            varchar(50),
    "PIN4"            varchar(50),
    "PIN5"            varchar(50),
    "CtivoDefault"    varchar(20),
    "Xsl"             varchar(200),
    "Sigla"           varchar(20),
    "TRXForma"        varchar(50),
    "TRXCuentas"      text,
    "TRXDefinicion"   text,
    "DocIMP"          text,           -- trxbyId: the documents the transaction prints (General/getDocumentosbyIdTrx)
    "KAsociada"       varchar(30),
    "Accion"          varchar(50),
    "IdLorrinix"      varchar(20),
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
    "TipoTrx"         varchar(10) DEFAULT 'PR',  -- PR a loan's entry, RV once reversed (M3's ReversoM3.UpdateDiarioARV, FRNKatios.procesarReversoXIDDiario)
    "IdReverso"       varchar(30),  -- M3's ReversoM3.UpdateDiarioARV: the entry that reversed it
    "IdLorrinix"      varchar(20),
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
    "PRPrioridad"       integer,     -- a number: RNProceso writes 3, FRNKatios orders by ISNULL(PRPrioridad, 3) (Motor2's runner)
    "TDoc"              varchar(30),
    "NDoc"              varchar(30),
    "EnUso"             varchar(5) DEFAULT '0',
    "IdLorrinix"        varchar(20),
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
    "Notifica"      integer DEFAULT 0,
    "TMPMensaje"    text,           -- ServGenerales RNBPM.auMatrizProcesos (BPM design): the change's message template
    "TMPValidaciones" text,         -- the same: the change's validations
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes")
);

-- Usury rates in force between two dates (getUsuraActual).
CREATE TABLE IF NOT EXISTS "Usura" (
    "IdKatios"   varchar(20) NOT NULL,
    "FechaI"     date        NOT NULL,
    "FechaF"     date        NOT NULL,
    "Valor"      numeric(10,4) NOT NULL,
    "IdLorrinix" varchar(20),
    PRIMARY KEY ("IdKatios", "FechaI")
);

-- Loan products of a company: their configuration documents are text columns (the code loads
-- them from the row's attributes); TrxsPPal is xml (read as the row's child element).
CREATE TABLE IF NOT EXISTS "ProductosxFondo" (
    "IdKatios"          varchar(20)  NOT NULL,
    "Nombre"            varchar(50)  NOT NULL,
    "Tipo"              varchar(20),
    "Ctivo"             bigint       DEFAULT 0,
    "Mora"              numeric(10,4),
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
    "Pagos"             text,          -- ABCuotas.pagarC: the payment rules (Regla ID MTAMORA, NOCUOTASAFAVOR)
    "TrxsPPal"          xml,
    "TrxAux"            text,
    "TRXDefinicion"     text,
    "xAPLPago"          text,
    "Administrativos"   text,
    "ADICIONALES"       text,
    "PagoCuota"         text,
    "PagoTotal"         text,
    "MetodologiaCompra" varchar(50),
    "IdSiglaPrd"        varchar(20),
    "PRODCONFGEN"       text,          -- CausacionMX (IUCreditoPromotora): the promoters' product's general configuration
    "IdLorrinix"        varchar(20),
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
    "IdLorrinix"     varchar(20),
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
    "SCActual"            numeric(18,2) DEFAULT 0,
    "InteresesCapital"    numeric(18,2) DEFAULT 0,
    "SCAK"                numeric(18,2) DEFAULT 0,
    "SCAI"                numeric(18,2) DEFAULT 0,
    "IMTOTAL"             numeric(18,2) DEFAULT 0,
    "KPAGADO"             numeric(18,2) DEFAULT 0,
    "IPAGADO"             numeric(18,2) DEFAULT 0,
    "PIncorporacion"      numeric(18,6) DEFAULT 0,
    "SaldoDesembolsado"   numeric(18,2) DEFAULT 0,
    "FDMetodologiaPagoFond" numeric(18,0) DEFAULT -1,
    "FDCuentaRecaudoFond" varchar(30),
    "SaldoEfectivo"       numeric(18,2) DEFAULT 0,
    "SaldoTitulos"        numeric(18,2) DEFAULT 0,
    "CPagadasF"           integer DEFAULT 0,
    "SKFondeador"         numeric(18,2) DEFAULT 0,
    "BUSURA"              varchar(30),
    "CodCtivoCompra"      numeric(18,0),
    "CtivoCompra"         varchar(30),
    "IdCuentaOrden"       numeric(18,0),
    "TDocEmpresa"         varchar(30),
    "NDocEmpresa"         varchar(30),
    "Impuestos"           text,
    "XSolicitud"          xml,
    "EstadoPago"          varchar(20),   -- SP_CALCULAEPAGO: ALDIA, MORA or CANCELADO
    "NombrePagaduria"     varchar(200),  -- FRNKatios.get_NombrePagaduria: the payroll payer's name
    "PrestarDinero"       boolean DEFAULT false, -- RenveRex Prestamo (Caja.CRIngresoPagoCuota): the loan's header as the cash desk reads it
    "FechaInicio"         timestamp,     -- Prestamo: the effective date
    "InteresMora"         numeric(18,6), -- Prestamo: the late-payment rate
    "Cuotas"              integer,       -- Prestamo: the number of instalments
    "ValorCuota"          numeric(18,2), -- Prestamo: the fixed instalment
    "NumeroCuota"         integer,       -- Prestamo: the next instalment to pay
    "CapitalActual"       numeric(18,2), -- Prestamo: the capital owed
    "ValorInteresCuota"   numeric(18,2), -- Prestamo: the next instalment's interest
    "ValorCapitalCuota"   numeric(18,2), -- Prestamo: the next instalment's capital
    "ClaIntereses"        bigint,        -- Prestamo: the interest account
    "Fondeador"           varchar(60),   -- Prestamo.Salvar(command): the funder
    "IdLorrinix"          varchar(20),
    PRIMARY KEY ("IdKatios", "IdPrestamo")
);
CREATE OR REPLACE VIEW "Prstms" AS SELECT * FROM "Prestamos";
-- PrstmsSaldos: the loans' balances, as the code reads them apart (they are columns of the loan).
CREATE OR REPLACE VIEW "PrstmsSaldos" AS SELECT * FROM "Prestamos";

-- Portfolio sales: a loan sold to a funder (VentaXFondo, by sale project) and its instalments sold
-- (VentaDetalle, TipoF 'F'). The payment reads them to post a sold instalment as the funder's
-- (FRNKatios.getMetodologiaCuota, prestamo_getVentas).
CREATE TABLE IF NOT EXISTS "VentaXFondo" (
    "IdKatios"          varchar(20) NOT NULL,
    "Proyecto"          bigint      NOT NULL,
    "IdPrestamo"        bigint      NOT NULL,
    "TDocF"             varchar(30),
    "NDocF"             varchar(30),
    "Nombre"            varchar(200),
    "Estado"            varchar(30),
    "SubEstado"         varchar(30),
    "MetodologiaCont"   varchar(10),
    "IdCuenta"          varchar(30),
    "IdDiario"          varchar(30),
    "Tasa"              numeric(18,6),
    "XMil"              numeric(18,6),
    "FondoR"            numeric(18,6),
    "ValorFondoR"       numeric(18,2),
    "ValorCostos"       numeric(18,2),
    "ValorIngreso"      numeric(18,2),
    "SaldoNegociacion"  numeric(18,2),
    "ValorCompra"       numeric(18,2),
    "ValorNegociacion"  numeric(18,2),
    "CVendidas"         integer,
    "FCompra"           timestamp,
    "FPPago"            timestamp,
    "FUPago"            timestamp,
    "FechaAjuste"       timestamp,
    "APLICAAJUSTE"      varchar(10),
    PRIMARY KEY ("IdKatios", "Proyecto", "IdPrestamo")
);
CREATE TABLE IF NOT EXISTS "VentaDetalle" (
    "IdKatios"             varchar(20) NOT NULL,
    "Proyecto"             bigint      NOT NULL,
    "IdPrestamo"           bigint      NOT NULL,
    "Cuota"                integer     NOT NULL,
    "TipoF"                varchar(5),
    "NDocF"                varchar(30),
    "IdCuenta"             varchar(30),
    "TipoDocumento"        numeric(18,0),
    "NoDocumento"          varchar(50),
    "Banco"                varchar(100),
    "CuentaBancaria"       varchar(50),
    "DiasVenta"            integer,
    "FechaVencimiento"     timestamp,
    "CapitalAlVencimiento" numeric(18,2),
    "ValorNegociacion"     numeric(18,2),
    "ValorFondoR"          numeric(18,2),
    "VNegociadoV"          numeric(18,2),
    PRIMARY KEY ("IdKatios", "Proyecto", "IdPrestamo", "Cuota")
);
-- The obligations a loan buys or pays off (PrstmsCC: a purchase or clean-up, SN, and a pending
-- instalment, CP), registered with its captures (registrarAdicionales: APRSMTSCC, then SP_DELPrstmscc).
CREATE TABLE IF NOT EXISTS "PrstmsCC" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdPrestamo"   bigint      NOT NULL,
    "Tipo"         varchar(10),
    "TDocEntidad"  varchar(30),
    "NDocEntidad"  varchar(30),
    "FVencimiento" date,
    "Producto"     varchar(50),
    "NoObligacion" varchar(50),
    "ValorCuota"   numeric(18,2),
    "ValorTotal"   numeric(18,2),
    "FDesembolso"  date,
    "VDesembolso"  numeric(18,2),
    "CuentaPrin"   varchar(30),
    "TipoAdd"      varchar(10),   -- '1' while registered in the current registration
    "IdDiario"     bigint         -- PRSTSM.reversarPrstmsCC: the entry that paid it, undone with it
);
-- The disbursements a loan had in an earlier system, by its Ctivo (FRNKatios.get_MovimientosHistoricos).
CREATE TABLE IF NOT EXISTS "GirosInfoHistorico" (
    "IdKatios"    varchar(20) NOT NULL,
    "Ctivo"       varchar(30) NOT NULL,
    "Fecha"       timestamp,
    "Valor"       numeric(18,2),
    "Descripcion" varchar(200)
);

-- What each transaction did to a loan (ADetalle): its headers (PRSTMSENC: the transaction, value,
-- instalment and journal entry, on the loan IdProducto) and their detail lines (PrstmsDetalle: each
-- field or concept changed, with its new and former value).
CREATE TABLE IF NOT EXISTS "PRSTMSENC" (
    "Id"           bigserial PRIMARY KEY,
    "IdKatios"     varchar(20) NOT NULL,
    "IdEncabezado" bigint,
    "IdTrx"        varchar(20),
    "VALOR"        numeric(18,2) DEFAULT 0,
    "SALDO"        numeric(18,2) DEFAULT 0,
    "CUOTA"        integer DEFAULT 0,
    "REFERENCIA"   varchar(200),
    "IdDiario"     bigint,
    "IdProducto"   varchar(30),   -- the loan, as the journal's Cuenta (joined with it)
    "CodCtivo"     varchar(30),
    "Ctivo"        varchar(30),
    "IdLorrinix"   varchar(20)
);
CREATE TABLE IF NOT EXISTS "PrstmsDetalle" (
    "IdDetalle"      bigserial PRIMARY KEY,
    "IdKatios"       varchar(20) NOT NULL,
    "IdPrestamo"     varchar(30),
    "IdTRX"          varchar(20),
    "IdDiario"       bigint,
    "IdEncabezado"   bigint,
    "Nombre"         varchar(100),
    "NombreCuenta"   varchar(100),
    "Debito"         numeric(18,2) DEFAULT 0,
    "Credito"        numeric(18,2) DEFAULT 0,
    "Estado"         text DEFAULT '',
    "EAnterior"      text DEFAULT '',
    "Valor"          numeric(18,2) DEFAULT 0,
    "IdCuenta"       varchar(30),
    "CuentaContable" varchar(30),
    "NDocT"          varchar(30),
    "TDocT"          varchar(30),
    "Memo"           varchar(256),
    "NoCuota"        integer,
    "FechaPago"      varchar(30),
    "Fecha"          timestamp DEFAULT now(),
    "IdLorrinix"     varchar(20)
);
-- A loan's concepts (charges, insurance, fees, balances in favour): what each owes (SC), has paid
-- (PAGADO) and totals (TOTAL); SP_INSUPDPRSTMConcepto keeps them, SP_GETCONCEPTOS reads them.
CREATE TABLE IF NOT EXISTS "ConceptosxFondo" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdPrestamo" bigint       NOT NULL,
    "NOMBRE"     varchar(100) NOT NULL,
    "SIGLA"      varchar(30),
    "SC"         numeric(18,2) DEFAULT 0,
    "PAGADO"     numeric(18,2) DEFAULT 0,
    "TOTAL"      numeric(18,2) DEFAULT 0,
    "VALOR"      numeric(18,2) DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdPrestamo", "NOMBRE")
);
-- A loan's variable schedule: each concept (Capital, Interes, FECHA ...) of each instalment
-- (PRSTSM.addAmortizacionVarFromDetalleVar, a change of conditions).
CREATE TABLE IF NOT EXISTS "AmortizacionVarPrstms" (
    "IdKatios"         varchar(20)  NOT NULL,
    "IdPrestamo"       bigint       NOT NULL,
    "Cuota"            integer      NOT NULL,
    "FechaVencimiento" date,
    "Concepto"         varchar(50)  NOT NULL,
    "Valor"            numeric(18,2),
    PRIMARY KEY ("IdKatios", "IdPrestamo", "Cuota", "Concepto")
);
-- The instalments of a disbursed loan with the documents and amounts of their negotiation
-- (SP_ADDAMORTIZACIONDESEMBOLSO, one row an instalment, written by FRNKatios.insertAmortizacion).
CREATE TABLE IF NOT EXISTS "AmortizacionDesembolso" (
    "Id"                   bigserial PRIMARY KEY,
    "IdKatios"             varchar(20) NOT NULL,
    "IdPrestamo"           bigint,
    "IdDiario"             varchar(30),
    "TipoDocumento"        varchar(30), 
    "NoDocumento"          varchar(50),
    "Banco"                varchar(100),
    "CuentaBancaria"       varchar(50),
    "Dias"                 integer,
    "ValorNegociacion"     numeric(18,2),
    "ValorFondoR"          numeric(18,2),
    "ValorCostos"          numeric(18,2),
    "ValorIngreso"         numeric(18,2),
    "Cuota"                integer,
    "FechaVencimiento"     date,
    "CapitalAlVencimiento" numeric(18,2)
);

-- ===================================================================================================
-- Origination (Motor2 over RenveRex): the payroll payers (pagadurias) that the engine's rules read
-- through get_PagaduriaBusqueda (sector 1 public, 2 private; Escalafon, the kind of payroll, picks
-- the public-sector rules), their income and deductions, and a process's definition.
-- Callers: RenveRex (FRNKatios get_PagaduriaBusqueda, empresa_defProcesos), Motor2 (OriginarRN
-- through WE7Fachada), Documentos.
-- ===================================================================================================
CREATE TABLE IF NOT EXISTS "PagaduriaVF" (
    "IdKatios"        varchar(20)  NOT NULL,
    "CodigoPag"       bigint       NOT NULL,
    "CodigoAlterno"   varchar(30),
    "CodigoPropio"    varchar(30),
    "CodPagaduriaAux" bigint,
    "TDoc"            varchar(5)   DEFAULT '3',
    "NDoc"            varchar(30)  NOT NULL,
    "Nombre"          varchar(200) NOT NULL,
    "sector"          integer      NOT NULL DEFAULT 1,
    "Escalafon"       integer      NOT NULL DEFAULT 0,
    "KaAsociada"      varchar(200),
    "productos"       varchar(500),
    "Segmentos"       varchar(200),
    "TVinculacion"    varchar(50),
    "FechaRenovacion" date,
    "IdLorrinix"      varchar(20),
    PRIMARY KEY ("IdKatios", "CodigoPag")
);
CREATE TABLE IF NOT EXISTS "PAGADURIAINGRESOSDEDUCCIONES" (
    "IdKatios"    varchar(20) NOT NULL,
    "CodigoPag"   bigint      NOT NULL,
    "PGContratos" text,
    "IdLorrinix"  varchar(20),
    "ProteccionSalarial" numeric(18,2), -- FRNLorrinix.empresa_Pagadurias: the payroll's salary protection
    PRIMARY KEY ("IdKatios", "CodigoPag")
);
-- The rest of a payroll payer's settings that FRNLorrinix.empresa_Pagadurias joins (the loan engine
-- reads them as it makes a loan): its payroll's period and date, its deadline for news, its days to
-- approve an incorporation.
CREATE TABLE IF NOT EXISTS "PagaduriaPagos" (
    "IdKatios"     varchar(20) NOT NULL,
    "CodigoPag"    bigint      NOT NULL,
    "Periodicidad" varchar(30),
    "FechaNomina"  varchar(30),
    "IdLorrinix"   varchar(20),
    PRIMARY KEY ("IdKatios", "CodigoPag")
);
CREATE TABLE IF NOT EXISTS "PagaduriaNovedades" (
    "IdKatios"       varchar(20) NOT NULL,
    "CodigoPag"      bigint      NOT NULL,
    "FechaNovedades" varchar(30),
    "IdLorrinix"     varchar(20),
    PRIMARY KEY ("IdKatios", "CodigoPag")
);
CREATE TABLE IF NOT EXISTS "PagaduriaIncorporaciones" (
    "IdKatios"            varchar(20) NOT NULL,
    "CodigoPag"           bigint      NOT NULL,
    "DiasEntregaVisacion" integer,
    "IdLorrinix"          varchar(20),
    PRIMARY KEY ("IdKatios", "CodigoPag")
);
-- What a loan brought from an earlier system (FRNKatios.get_ValoresAnticipados, by the payment): its
-- grace days, initial interest, capitalization and retention (TValoresIAnticipados) and its refunds
-- (TValoresReintegros), by its Ctivo; and a loan's guarantee fee (FNZXCredito, by its Ctivo in Credito).
CREATE TABLE IF NOT EXISTS "TValoresIAnticipados" (
    "IdKatios"       varchar(20) NOT NULL,
    "Ctivo"          varchar(30) NOT NULL,
    "DGracia"        integer,
    "IIniciales"     numeric(18,2),
    "Capitalizacion" numeric(18,2),
    "RETENCION"      numeric(18,2),
    "IdLorrinix"     varchar(20),
    PRIMARY KEY ("IdKatios", "Ctivo")
);
CREATE TABLE IF NOT EXISTS "TValoresReintegros" (
    "IdKatios"       varchar(20) NOT NULL,
    "Ctivo"          varchar(30) NOT NULL,
    "TIPOREINTEGRO"  varchar(30),
    "Valor"          numeric(18,2),
    "IdLorrinix"     varchar(20)
);
CREATE TABLE IF NOT EXISTS "FNZXCredito" (
    "Credito"           varchar(30) PRIMARY KEY,
    "ValFianza"         numeric(18,2),
    "CodigoPagaduria"   varchar(30),
    "DiasIncorporacion" integer,
    "Periodos"          numeric(18,4)
);

-- A person's work contracts: the employer (PCTDocEmpresa/PCNDocEmpresa, a payroll payer's NDoc),
-- the kind of contract (1 fixed term ... 5 pensioner, 6 free appointment), the levels of the
-- payroll's scale, the dates of entry and exit and the income.
CREATE TABLE IF NOT EXISTS "PContratos" (
    "IdKatios"          varchar(20)  NOT NULL,
    "TDoc"              varchar(5)   NOT NULL,
    "NDoc"              varchar(30)  NOT NULL,
    "PCTDocEmpresa"     varchar(5)   NOT NULL DEFAULT '3',
    "PCNDocEmpresa"     varchar(30)  NOT NULL,
    "PCTipoContrato"    varchar(5),
    "PCEscalafonNivel1" varchar(100),
    "PCEscalafonNivel2" varchar(100),
    "PCFechaIngreso"    date,
    "PCFechaSalida"     date,
    "PCTotalIngresos"   numeric(18,2) DEFAULT 0,
    "IdLorrinix"        varchar(20),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "PCTDocEmpresa", "PCNDocEmpresa")
);

-- Accrual (CausacionMX over RenveRex): the variable installments as the accrual reads them
-- (Causacion.TraerPrestamosACausar joins them by IdLorrinix), one row a concept of an installment:
-- the engine's variable schedule (AmortizacionVarPrstms) under the company's other name.
CREATE OR REPLACE VIEW "AmortizacionVariable" AS SELECT a.*, a."IdKatios" AS "IdLorrinix" FROM "AmortizacionVarPrstms" a;

-- Loan applications (SP_ADDSolicitudPropia), numbered by the journal's counter; their state is the
-- SOLICITUDES process (TProcesos). Their dynamic captures are ValoresCapturasDinamicas rows (NoProducto is
-- the application), defined per product by CaptDinamicasXFondo and its structures (EstructuraXCapturas).
CREATE TABLE IF NOT EXISTS "SolicitudesxFondo" (
    "IdKatios"           varchar(20) NOT NULL,
    "IdSolicitud"        varchar(30) NOT NULL,
    "Fecha"              date,
    "Dias"               numeric(18,2),
    "Valor"              numeric(18,2),
    "PlazoInicial"       integer,
    "ValorInicial"       numeric(18,2),
    "Plazo"              integer,
    "ValorCuota"         numeric(18,2),
    "ValorAdmin"         numeric(18,2),
    "Interes"            numeric(18,6),
    "InteresInicial"     numeric(18,6),
    "Producto"           varchar(50),
    "ValorSeguro"        numeric(18,2),
    "SEGFactor"          numeric(18,6),
    "NDoc"               varchar(30),
    "TDoc"               varchar(30),
    "Solidarios"         text,
    "Descripcion"        varchar(200),
    "KAsociada"          varchar(30),
    "Comercial"          varchar(60),
    "PValorAdmin"        numeric(18,6),
    "TipoDesembolso"     varchar(30),
    "CuentaDesembolso"   varchar(30),
    "Cargos"             text,
    "PGCodigo"           bigint,
    "OFCodigo"           bigint,
    "ParteSolicitud"     text,
    "IDTipoAmortizacion" text,
    "ValorCuotaTotal"    numeric(18,2),
    "Segmento"           integer,
    "VerificacionT"      text DEFAULT '<VERIFICACIONT/>',
    "Prioridad"          varchar(20),
    "Causales"           text DEFAULT '<CAUSALES/>', -- Motor2 (EjecutarProcesos, SP_UPDDatosXEstadoSP): the causes found, as CAUSALES
    "PCIdCuenta"         varchar(30) GENERATED ALWAYS AS ("CuentaDesembolso") STORED, -- FRNKatios.empresa_SolicitudesSinAsignar (Motor2's runner)
    "Desembolso"         varchar(30) GENERATED ALWAYS AS ("TipoDesembolso") STORED,   -- the same, under the names it reads
    "IdLorrinix"         varchar(20),
    PRIMARY KEY ("IdKatios", "IdSolicitud")
);
CREATE TABLE IF NOT EXISTS "ValoresCapturasDinamicas" (
    "Id"          bigserial PRIMARY KEY,
    "IdKatios"    varchar(20) NOT NULL,
    "NoProducto"  varchar(30) NOT NULL,
    "IdCaptura"   varchar(100) NOT NULL,
    "Valor"       text,
    "Descripcion" varchar(200),
    "IdPrestamo"  numeric(18,0)
);
CREATE TABLE IF NOT EXISTS "CaptDinamicasXFondo" (
    "IdKatios"    varchar(20) NOT NULL,
    "Tipo"        varchar(50) NOT NULL,
    "CDCodigo"    varchar(30) NOT NULL,
    "CDGrupos"    varchar(50),
    "ESCodigo"    varchar(30),
    "CDNombre"    varchar(100),
    "TABNombre"   varchar(100),
    "Orden"       integer DEFAULT 0,
    PRIMARY KEY ("IdKatios", "Tipo", "CDCodigo")
);
CREATE TABLE IF NOT EXISTS "EstructuraXCapturas" (
    "ESCodigo"    varchar(30) PRIMARY KEY,
    "ESNombre"    varchar(100),
    "ESDefinicion" text
);

-- Disbursement instructions (InstruccionGiroBD): one per entity (an application or a loan) and process,
-- with its details (InstruccionGiroDetalle: how much goes by which channel, to which account).
CREATE TABLE IF NOT EXISTS "InstruccionGiro" (
    "IdKatios"    varchar(20) NOT NULL,
    "IdGiro"      varchar(30) NOT NULL,
    "TipoEntidad" varchar(30),
    "IdEntidad"   varchar(30),
    "Valor"       numeric(18,2) DEFAULT 0,
    "Fecha"       timestamp,
    "Proceso"     varchar(30),
    PRIMARY KEY ("IdKatios", "IdGiro")
);
CREATE TABLE IF NOT EXISTS "InstruccionGiroDetalle" (
    "IdKatios"      varchar(20) NOT NULL,
    "IdGiro"        varchar(30) NOT NULL,
    "IdGiroDetalle" varchar(30) NOT NULL,
    "Valor"         numeric(18,2) DEFAULT 0,
    "Canal"         varchar(30),
    "DetalleCanal"  xml,
    PRIMARY KEY ("IdKatios", "IdGiro", "IdGiroDetalle")
);

-- ----- procedures -----

-- SPObtenerCtivo (RNGeneral.get_CtivoFondo, Movimiento.crearTransaccionDiario): takes the next
-- number of a transaction's counter and answers it as (CodCtivo, Ctivo), read as Col0 and Col1.
-- A code not yet used starts its counter at 1, named after the code and of the SISTEMA kind (the
-- journal's screens list each code with its name and kind).
CREATE OR REPLACE FUNCTION "SPObtenerCtivo"("IdKatios" varchar, "IdTrx" varchar)
RETURNS TABLE("CodCtivo" integer, "Ctivo" bigint) LANGUAGE sql AS $$
INSERT INTO "TRX" AS t ("IdKatios", "IdTrx", "Descripcion", "Ctivo", "Tipo") VALUES ($1, $2, 'Transaccion ' || $2, 1, 'SISTEMA')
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
INSERT INTO "TRX" AS t ("IdKatios", "IdTrx", "Descripcion", "CtivoFondeador", "Tipo") VALUES ($1, $2, 'Transaccion ' || $2, 1, 'SISTEMA')
ON CONFLICT ("IdKatios", "IdTrx") DO UPDATE SET "CtivoFondeador" = t."CtivoFondeador" + 1
RETURNING t."CodCtivo", t."CtivoFondeador" $$;

-- PQRs (petitions, complaints and claims) of a company (FRNKatios.addPQRS, modificarPQRS, PQR_getPqrByID,
-- ServGenerales' PQR): one row a PQR under its consecutive number, with the users who filed it.
CREATE TABLE IF NOT EXISTS "OBVANEX_PQRS" (
    "IdLorrinix"     varchar(20)  NOT NULL,
    "Consecutivo"    integer      NOT NULL,
    "TDoc"           varchar(5),
    "NDoc"           varchar(30),
    "Tema"           varchar(20),
    "Descripcion"    text,
    "NumeroFactura"  varchar(50),
    "Estado"         varchar(20),
    "UsuarioActivo"  varchar(60),
    "UsuarioProceso" varchar(60),
    "Fecha"          timestamp    DEFAULT now(),
    PRIMARY KEY ("IdLorrinix", "Consecutivo")
);
-- OBVANEX_GETPQRS: the PQR of the number, as RESPUESTA/PQRS (none when there is no such PQR).
CREATE OR REPLACE FUNCTION "OBVANEX_GETPQRS"("IDLORRINIX" varchar, "CONSECUTIVO" varchar, "TDOC" varchar, "NDOC" varchar, "TEMA" varchar,
    "DESCRIPCION" varchar, "NUMEROFACTURA" varchar, "ESTADO" varchar, "USUARIOACTIVO" varchar, "USUARIOPROCESO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PQRS", xmlattributes(q."IdLorrinix" AS "IdLorrinix", q."Consecutivo" AS "Consecutivo", q."TDoc" AS "TDoc", q."NDoc" AS "NDoc",
                      q."Tema" AS "Tema", q."Descripcion" AS "Descripcion", q."NumeroFactura" AS "NumeroFactura", q."Estado" AS "Estado"))
    FROM "OBVANEX_PQRS" q WHERE q."IdLorrinix" = $1 AND q."Consecutivo"::text = $2
$$;
-- OBVANEX_ADDPQRS: the PQR filed under the company's next number (ABIERTA when it names no state).
CREATE OR REPLACE FUNCTION "OBVANEX_ADDPQRS"("IDLORRINIX" varchar, "CONSECUTIVO" varchar, "TDOC" varchar, "NDOC" varchar, "TEMA" varchar,
    "DESCRIPCION" varchar, "NUMEROFACTURA" varchar, "ESTADO" varchar, "USUARIOACTIVO" varchar, "USUARIOPROCESO" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
DECLARE sConsecutivo varchar;
BEGIN
    INSERT INTO "OBVANEX_PQRS" ("IdLorrinix", "Consecutivo", "TDoc", "NDoc", "Tema", "Descripcion", "NumeroFactura", "Estado", "UsuarioActivo", "UsuarioProceso")
    SELECT $1, coalesce(max(x."Consecutivo"), 0) + 1, $3, $4, $5, $6, $7, coalesce(nullif($8, ''), 'ABIERTA'), $9, $10 FROM "OBVANEX_PQRS" x WHERE x."IdLorrinix" = $1
    RETURNING "Consecutivo" INTO sConsecutivo;
    RETURN QUERY SELECT * FROM "OBVANEX_GETPQRS"($1, sConsecutivo, $3, $4, $5, $6, $7, $8, $9, $10);
END $$;
-- OBVANEX_UPDPQRS: the PQR's data changed (what comes empty is kept); an unknown number is refused.
CREATE OR REPLACE FUNCTION "OBVANEX_UPDPQRS"("IDLORRINIX" varchar, "CONSECUTIVO" varchar, "TDOC" varchar, "NDOC" varchar, "TEMA" varchar,
    "DESCRIPCION" varchar, "NUMEROFACTURA" varchar, "ESTADO" varchar, "USUARIOACTIVO" varchar, "USUARIOPROCESO" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "OBVANEX_PQRS" SET "Tema" = coalesce(nullif($5, ''), "Tema"), "Descripcion" = coalesce(nullif($6, ''), "Descripcion"),
        "NumeroFactura" = coalesce(nullif($7, ''), "NumeroFactura"), "Estado" = coalesce(nullif($8, ''), "Estado"), "UsuarioActivo" = $9
    WHERE "IdLorrinix" = $1 AND "Consecutivo"::text = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'La PQR % no existe', $2; END IF;
    RETURN QUERY SELECT * FROM "OBVANEX_GETPQRS"($1, $2, $3, $4, $5, $6, $7, $8, $9, $10);
END $$;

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

-- PrestamoEncabezadoCaja (by SP_ADDPRESTAMO(P), SP_UPDPRESTAMO, SP_UPDPRESTAMOSSALDOS): the loan's header
-- as the cash desk's Prestamo reads it (Caja.CRIngresoPagoCuota), kept from the engine's columns as it
-- writes, disburses and pays the loan: the start, instalments and instalment of the plan, the product's
-- late rate and interest account, and, unless the cash desk has taken more instalments than the engine,
-- the next instalment after those paid with its interest and capital on the capital owed.
CREATE OR REPLACE PROCEDURE "PrestamoEncabezadoCaja"("IdKatios" varchar, "IdPrestamo" bigint) LANGUAGE sql AS $$
UPDATE "Prestamos" p SET "FechaInicio" = p."FechaInicial", "Cuotas" = p."Plazo", "ValorCuota" = p."ValorCuotaCorriente",
    "NumeroCuota" = CASE WHEN c.m THEN p."Cpagadas" + 1 ELSE p."NumeroCuota" END,
    "CapitalActual" = CASE WHEN c.m THEN p."SaldoCapital" ELSE p."CapitalActual" END,
    "ValorInteresCuota" = CASE WHEN c.m THEN c.i ELSE p."ValorInteresCuota" END,
    "ValorCapitalCuota" = CASE WHEN c.m THEN p."ValorCuotaCorriente" - c.i ELSE p."ValorCapitalCuota" END,
    "InteresMora" = coalesce(p."InteresMora", f."Mora", 0),
    "ClaIntereses" = coalesce(p."ClaIntereses", CASE WHEN f."ctaIntCorrientes" ~ '^[0-9]+$' THEN f."ctaIntCorrientes"::bigint END, 0)
FROM (SELECT q."NumeroCuota" IS NULL OR q."NumeroCuota" <= q."Cpagadas" + 1 AS m, round(q."SaldoCapital" * q."Interes" / 100, 2) AS i, q."Producto"
      FROM "Prestamos" q WHERE q."IdKatios" = $1 AND q."IdPrestamo" = $2) c
LEFT JOIN "ProductosxFondo" f ON f."IdKatios" = $1 AND f."Nombre" = c."Producto"
WHERE p."IdKatios" = $1 AND p."IdPrestamo" = $2 $$;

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
    INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "IdTipoPrestamo", "FechaCreacion", "FechaInicial",
        "FechaDesembolso", "CapitalSolicitado", "CapitalInicial", "Interes", "Plazo", "IdEstado", "Solidarios", "Producto", "Ctivo", "Linea",
        "CExtras", "Empresa", "Asociado1", "Asociado2", "Asociado3", "TDocPagaduria", "NDocPagaduria", "TDocFondeador", "NDocFondeador",
        "Solicitud", "SubEstado", "PGCodigo", "OFCodigo", "KAsociada", "Comercial", "Parametros", "Ccausadas", "Cpagadas", "Cvencidas",
        "SaldoAFavor", "ValorCuotaCorriente", "ValorCuotaTotal", "FechaUltimoPago", "CapitalVencido", "DiasIncorporacion",
        "MetodoIncorporacion", "IdProyectoVenta", "SaldoCapital", "Impuestos", "XSolicitud")
    VALUES ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "IdTipoPrestamo", "FechaCreacion", "FechaInicial",
        "FechaDesembolso", "CapitalSolicitado", "CapitalInicial", "Interes", "Plazo", "IdEstado", "Solidarios", "Producto", "Ctivo", "Linea",
        "CExtras", "Empresa", "Asociado1", "Asociado2", "Asociado3", "TDocPagaduria", "NDocPagaduria", "TDocFondeador", "NDocForndedador",
        "Solicitud", "SubEstado", "PGCodigo", "OFCodigo", "KAsociada", "Comercial", "Parametros", coalesce("Ccausadas", 0), coalesce("Cpagadas", 0),
        coalesce("Cvencidas", 0), coalesce("SaldoAFavor", 0), "ValorCuotaCorriente", "ValorCuotaTotal", "FechaUltimoPago", coalesce("CapitalVencido", 0),
        coalesce("DiasIncorporacion", 0), "MetodoIncorporacion", "IdProyectoVenta", coalesce("SaldoCapital", "CapitalInicial"), "Impuestos", "XSolicitud");
    CALL "PrestamoEncabezadoCaja"("IdKatios", "IdPrestamo");
END $$;

-- SP_ADDPRESTAMOP (FRNKatios.addPrestamos with a payroll payer's name, as prestamo_AddMGR imports a
-- loan): the loan as SP_ADDPRESTAMO writes it, with the payer's name and its concepts
-- (<CONCEPTOS><CONCEPTO NOMBRE VALOR/></CONCEPTOS>, kept as SP_INSUPDPRSTMConcepto keeps them).
CREATE OR REPLACE PROCEDURE "SP_ADDPRESTAMOP"("IdKatios" varchar, "NDoc" varchar, "TDoc" varchar, "IdPrestamo" bigint, "Descripcion" varchar,
    "IdTipoPrestamo" varchar, "FechaCreacion" date, "FechaInicial" date, "FechaDesembolso" date, "CapitalSolicitado" numeric,
    "CapitalInicial" numeric, "Interes" numeric, "Plazo" integer, "IdEstado" varchar, "Solidarios" text, "Producto" text, "Ctivo" numeric,
    "Linea" varchar, "CExtras" text, "Empresa" varchar, "Asociado1" varchar, "Asociado2" varchar, "Asociado3" varchar,
    "TDocPagaduria" varchar, "NDocPagaduria" varchar, "TDocFondeador" varchar, "NDocForndedador" varchar, "Solicitud" varchar,
    "SubEstado" varchar, "PGCodigo" varchar, "OFCodigo" numeric, "KAsociada" varchar, "Comercial" varchar, "Parametros" text,
    "Ccausadas" integer, "Cpagadas" integer, "Cvencidas" integer, "SaldoAFavor" numeric, "ValorCuotaCorriente" numeric, "ValorCuotaTotal" numeric, "FechaUltimoPago" date DEFAULT NULL, "CapitalVencido" numeric DEFAULT NULL,
    "DiasIncorporacion" integer DEFAULT NULL, "MetodoIncorporacion" text DEFAULT NULL, "IdProyectoVenta" varchar DEFAULT NULL,
    "SaldoCapital" numeric DEFAULT NULL, "NombrePagaduria" varchar DEFAULT NULL, "Conceptos" text DEFAULT NULL, "XSolicitud" xml DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    CALL "SP_ADDPRESTAMO"("IdKatios", "NDoc", "TDoc", "IdPrestamo", "Descripcion", "IdTipoPrestamo", "FechaCreacion", "FechaInicial",
        "FechaDesembolso", "CapitalSolicitado", "CapitalInicial", "Interes", "Plazo", "IdEstado", "Solidarios", "Producto", "Ctivo", "Linea",
        "CExtras", "Empresa", "Asociado1", "Asociado2", "Asociado3", "TDocPagaduria", "NDocPagaduria", "TDocFondeador", "NDocForndedador",
        "Solicitud", "SubEstado", "PGCodigo", "OFCodigo", "KAsociada", "Comercial", "Parametros", "Ccausadas", "Cpagadas", "Cvencidas", "SaldoAFavor",
        "ValorCuotaCorriente", "ValorCuotaTotal", "FechaUltimoPago", "CapitalVencido", "DiasIncorporacion", "MetodoIncorporacion",
        "IdProyectoVenta", "SaldoCapital", NULL, "XSolicitud");
    UPDATE "Prestamos" p SET "NombrePagaduria" = $47 WHERE p."IdKatios" = $1 AND p."IdPrestamo" = $4;
    IF coalesce($48, '') LIKE '<CONCEPTOS%' THEN CALL "SP_INSUPDPRSTMConcepto"($1, $4, $48); END IF;
END $$;

-- SP_GetVentaPrestamo (FRNKatios.get_VentaPrestamo, RNPrestamo.get_VentaPrestamo): the loan's sale to a
-- funder in the project asked (any project when none is), as <VXF .../> with its instalments sold in
-- <VND .../>, the columns of get_VentaPrestamoTrx's query and the funder's document as NDoc, the
-- sale's rate as TasaVenta; no row for a loan not sold.
CREATE OR REPLACE FUNCTION "SP_GetVentaPrestamo"("IDKATIOS" varchar, "IDPRESTAMO" varchar, "Proyecto" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "VXF", xmlattributes(v."IdPrestamo" AS "IDPRESTAMO", v."Proyecto" AS "Proyecto", v."IdCuenta" AS "CuentaOrden",
           to_char(v."FCompra", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FCompra", to_char(v."FPPago", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FPPago",
           v."Tasa" AS "Tasa", v."Tasa" AS "TasaVenta", v."XMil" AS "XMil", v."FondoR" AS "FondoR", v."TDocF" AS "TDocF", v."NDocF" AS "NDocF",
           v."NDocF" AS "NDoc", v."Nombre" AS "nombre", v."Estado" AS "Estado", v."MetodologiaCont" AS "MetodologiaCont",
           v."ValorNegociacion" AS "ValorNegociacion", v."ValorCompra" AS "ValorCompra", v."ValorFondoR" AS "ValorFondoR",
           v."ValorCostos" AS "ValorCostos", v."ValorIngreso" AS "ValorIngreso", v."SaldoNegociacion" AS "SaldoNegociacion"),
       (SELECT xmlagg(xmlelement(name "VND", xmlattributes(d."Cuota" AS "Cuota", d."TipoDocumento" AS "TipoDocumento",
                   to_char(d."FechaVencimiento", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaVencimiento", d."NoDocumento" AS "NoDocumento",
                   d."Banco" AS "Banco", d."CuentaBancaria" AS "CuentaBancaria", d."DiasVenta" AS "Dias", d."ValorNegociacion" AS "ValorNegociacion",
                   d."ValorFondoR" AS "ValorFondoR", d."CapitalAlVencimiento" AS "CapitalAlVencimiento", d."TipoF" AS "TipoF")) ORDER BY d."Cuota")
          FROM "VentaDetalle" d WHERE d."IdKatios" = v."IdKatios" AND d."Proyecto" = v."Proyecto" AND d."IdPrestamo" = v."IdPrestamo"))::text
FROM "VentaXFondo" v
WHERE v."IdKatios" = $1 AND v."IdPrestamo"::text = trim($2) AND (coalesce(trim($3), '') = '' OR v."Proyecto"::text = trim($3))
ORDER BY v."Proyecto" $$;

-- APRSMTSCC (registrarPrstmsCC[Transaccional], by registrarAdicionales): one obligation of the loan, marked
-- with TipoAdd ('1': of the registration under way); SP_DELPrstmscc, run after them, drops the loan's
-- obligations of earlier registrations and settles these, so the loan keeps those last registered.
CREATE OR REPLACE PROCEDURE "APRSMTSCC"("IdKatios" varchar, "Tipo" varchar, "TDocEntidad" varchar, "NDocEntidad" varchar, "IdPrestamo" bigint,
    "FVencimiento" date, "Producto" varchar, "NoObligacion" varchar, "ValorCuota" numeric, "ValorTotal" numeric, "FDesembolso" date,
    "VDesembolso" numeric, "CuentaPrin" varchar, "TipoAdd" varchar) LANGUAGE sql AS $$
INSERT INTO "PrstmsCC" ("IdKatios", "IdPrestamo", "Tipo", "TDocEntidad", "NDocEntidad", "FVencimiento", "Producto", "NoObligacion", "ValorCuota",
    "ValorTotal", "FDesembolso", "VDesembolso", "CuentaPrin", "TipoAdd")
VALUES ($1, $5, $2, $3, $4, nullif($6, '0001-01-01'), $7, $8, coalesce($9, 0), coalesce($10, 0), nullif($11, '0001-01-01'), coalesce($12, 0), $13, $14) $$;

CREATE OR REPLACE PROCEDURE "SP_DELPrstmscc"("IdKatios" varchar, "IdPrestamo" numeric) LANGUAGE sql AS $$
DELETE FROM "PrstmsCC" WHERE "IdKatios" = $1 AND "IdPrestamo" = $2 AND "TipoAdd" IS DISTINCT FROM '1';
UPDATE "PrstmsCC" SET "TipoAdd" = '0' WHERE "IdKatios" = $1 AND "IdPrestamo" = $2 $$;

-- SP_ADDPRESTAMOSCARGOS (FRNKatios.prestamosCargos_add, by addPrestamos): a loan's charge, written again
-- when it exists. (Written by motor2 for CausacionMX's loans, whose charges addPrestamos writes.)
CREATE OR REPLACE PROCEDURE "SP_ADDPRESTAMOSCARGOS"("IdKatios" varchar, "IdPrestamo" varchar, "TipoCargo" varchar, "Nombre" varchar,
    "Valor" numeric, "FinIncluido" integer DEFAULT 0, "Metodo" varchar DEFAULT NULL, "Cuenta" varchar DEFAULT '', "ValorCargo" varchar DEFAULT NULL,
    "XMLConfig" varchar DEFAULT NULL)
LANGUAGE sql AS $$
INSERT INTO "PrestamosCargos" ("IdKatios", "IdPrestamo", "TipoCargo", "Nombre", "Valor", "FinIncluido", "Metodo", "Cuenta", "ValorCargo", "XMLConfig")
VALUES ($1, $2, $3, $4, coalesce($5, 0), coalesce($6, 0), $7, coalesce($8, ''), coalesce(nullif($9, ''), '0')::numeric, $10)
ON CONFLICT ("IdKatios", "IdPrestamo", "TipoCargo", "Nombre") DO UPDATE SET "Valor" = excluded."Valor", "FinIncluido" = excluded."FinIncluido",
    "Metodo" = excluded."Metodo", "Cuenta" = excluded."Cuenta", "ValorCargo" = excluded."ValorCargo", "XMLConfig" = excluded."XMLConfig" $$;

-- SP_GETPRESTAMO (FRNKatios.get_OPrestamo): the loan as the XmlSerializer of PRSTSM reads it,
-- <PRESTAMOS .../> with its balances in <PRSTMSSALDOS .../>; no row for an unknown loan. Tipo 2
-- finds the loan by its Ctivo (the migration's and the refinancing's callers), else by IdPrestamo.
CREATE OR REPLACE FUNCTION "SP_GETPRESTAMO"("IDKatios" varchar, "IdPrestamo" integer, "Tipo" integer DEFAULT 1) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PRESTAMOS", xmlattributes(p."IdKatios" AS "IdLorrinix", p."IdPrestamo" AS "IdPrestamo", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
           p."Descripcion" AS "Descripcion", p."IdTipoPrestamo" AS "IdTipoPrestamo", to_char(p."FechaCreacion", 'YYYY-MM-DD"T"00:00:00') AS "FechaCreacion",
           to_char(p."FechaInicial", 'YYYY-MM-DD"T"00:00:00') AS "FechaInicial", to_char(p."FechaDesembolso", 'YYYY-MM-DD"T"00:00:00') AS "FechaDesembolso",
           p."CapitalSolicitado" AS "CapitalSolicitado", p."CapitalInicial" AS "CapitalInicial", p."Interes" AS "Interes", p."Plazo" AS "Plazo",
           p."IdEstado" AS "IdEstado", p."Solidarios" AS "Solidarios", p."Producto" AS "Producto", p."Ctivo" AS "Ctivo", p."Empresa" AS "Empresa",
           p."Asociado1" AS "Asociado1", p."Asociado2" AS "Asociado2", p."Asociado3" AS "Asociado3", p."TDocPagaduria" AS "TDocPagaduria",
           p."NDocPagaduria" AS "NDocPagaduria", p."TDocFondeador" AS "TDocFondeador", p."NDocFondeador" AS "NDocForndedador", p."Solicitud" AS "Solicitud",
           p."SubEstado" AS "SubEstado", p."PGCodigo" AS "PGCodigo", p."OFCodigo" AS "OFCodigo", p."KAsociada" AS "KAsociada", p."Comercial" AS "Comercial",
           p."Parametros" AS "Parametros", p."DiasIncorporacion" AS "DiasIncorporacion", p."MetodoIncorporacion" AS "MetodoIncorporacion",
           p."ValorCuotaCorriente" AS "ValorCuotaCorriente", p."ValorCuotaTotal" AS "ValorCuotaTotal", p."IdProyectoVenta" AS "IdProyectoVenta", p."EstadoPago" AS "estadopago",
           p."SaldoDesembolsado" AS "SaldoDesembolsado", p."PIncorporacion" AS "PIncorporacion", p."FDMetodologiaPagoFond" AS "FDMetodologiaPagoFond",
           p."FDCuentaRecaudoFond" AS "FDCuentaRecaudoFond", p."IdCuentaOrden" AS "IdCuentaOrden", p."TDocEmpresa" AS "TDocEmpresa",
           p."NDocEmpresa" AS "NDocEmpresa", p."Impuestos" AS "Impuestos"),
       xmlelement(name "PRSTMSSALDOS", xmlattributes(p."Ccausadas" AS "Ccausadas", p."Cpagadas" AS "Cpagadas", p."Cvencidas" AS "Cvencidas",
           to_char(p."FechaUltimoPago", 'YYYY-MM-DD"T"00:00:00') AS "FechaUltimoPago", p."CapitalVencido" AS "CapitalVencido",
           p."SaldoAFavor" AS "SaldoAFavor", p."SaldoCapital" AS "SaldoCapital", p."SCActual" AS "SCActual", p."InteresesCapital" AS "InteresesCapital",
           p."SCAK" AS "SCAK", p."SCAI" AS "SCAI", p."IMTOTAL" AS "IMTOTAL", p."KPAGADO" AS "KPAGADO", p."IPAGADO" AS "IPAGADO",
           p."SaldoEfectivo" AS "SaldoEfectivo", p."SaldoTitulos" AS "SaldoTitulos", p."CPagadasF" AS "CPagadasF", p."SKFondeador" AS "SKFondeador",
           p."BUSURA" AS "BUSURA")),
       -- CausacionMX (get_OPrestamo): the variable schedule as PRSTSM.DetalleVar, one DetalleVar an installment.
       (SELECT xmlelement(name "DetalleVar", xmlagg(c.x ORDER BY c."Cuota")) FROM (SELECT a."Cuota", xmlelement(name "DetalleVar",
               xmlelement(name "NoCuota", a."Cuota"), xmlelement(name "FechaVencimiento", to_char(max(a."FechaVencimiento"), 'YYYY/MM/DD')),
               xmlelement(name "conceptos", xmlagg(xmlelement(name "ConceptoDetalle", xmlelement(name "concepto", a."Concepto"),
                   xmlelement(name "valor", trim(to_char(a."Valor", 'FM999999999990.##'))))))) AS x
            FROM "AmortizacionVarPrstms" a WHERE a."IdKatios" = p."IdKatios" AND a."IdPrestamo" = p."IdPrestamo" GROUP BY a."Cuota") c
         HAVING count(*) > 0))::text
FROM "Prestamos" p WHERE p."IdKatios" = $1 AND CASE WHEN $3 = 2 THEN p."Ctivo" = $2 ELSE p."IdPrestamo" = $2 END $$;

-- SP_GETConfiguracionV2 (empresa_Configuracionv2): the company's configuration as <lorrinix .../>, and
-- again as <katios .../>, the other name of the same thing that the payment and refinancing code reads.
CREATE OR REPLACE FUNCTION "SP_GETConfiguracionV2"("IDLorrinix" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT x || replace(x, '<lorrinix ', '<katios ')
FROM (SELECT xmlelement(name "lorrinix", xmlattributes(k."IdKatios" AS "IdLorrinix", k."Empresa" AS "Empresa", k."IUEmpresa" AS "IUEmpresa",
       k."IURepresentante" AS "IURepresentante", k."XMLConfigPagos" AS "XMLConfigPagos"))::text AS x
      FROM "Katios" k WHERE k."IdKatios" = $1) c $$;

-- SP_ADDEncabezadoPRSTMS (EncabezadoPrstms_add): the headers of <ENCABEZADOS><ENCABEZADO .../></ENCABEZADOS>.
CREATE OR REPLACE PROCEDURE "SP_ADDEncabezadoPRSTMS"("IdKatios" varchar, "XEncabezado" text) LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "PRSTMSENC" ("IdKatios", "IdEncabezado", "IdTrx", "VALOR", "SALDO", "CUOTA", "REFERENCIA", "IdDiario", "IdProducto", "CodCtivo", "Ctivo")
    SELECT $1, nullif((xpath('/*/@IdEncabezado', e))[1]::text, '')::bigint, (xpath('/*/@IdTrx', e))[1]::text,
           coalesce(nullif((xpath('/*/@VALOR', e))[1]::text, ''), '0')::numeric, coalesce(nullif((xpath('/*/@SALDO', e))[1]::text, ''), '0')::numeric,
           coalesce(nullif((xpath('/*/@CUOTA', e))[1]::text, ''), '0')::integer, (xpath('/*/@REFERENCIA', e))[1]::text,
           nullif((xpath('/*/@IdDiario', e))[1]::text, '')::bigint, nullif((xpath('/*/@IdPrestamo', e))[1]::text, ''),
           (xpath('/*/@CodCtivo', e))[1]::text, (xpath('/*/@Ctivo', e))[1]::text
    FROM unnest(xpath('/ENCABEZADOS/ENCABEZADO', $2::xml)) e;
END $$;

-- SP_ADDPRSTMDetalle (prestamosDetalle_add): the lines of <DETALLES><DETALLE .../></DETALLES> of one transaction.
CREATE OR REPLACE PROCEDURE "SP_ADDPRSTMDetalle"("IdKatios" varchar, "IdPrestamo" numeric, "IdTRX" numeric, "IdDiario" numeric, "XDetalle" text, "IdEncabezado" numeric)
LANGUAGE plpgsql AS $$
BEGIN
    -- As ADetalle's accounting form reads a line: DB and CR post the amount, an update keeps the
    -- new and former value; NoCuota is the header's instalment.
    INSERT INTO "PrstmsDetalle" ("IdKatios", "IdPrestamo", "IdTRX", "IdDiario", "IdEncabezado", "Nombre", "NombreCuenta", "Debito", "Credito",
        "Estado", "EAnterior", "Valor", "IdCuenta", "CuentaContable", "NDocT", "TDocT", "Memo", "NoCuota")
    SELECT $1, $2, $3::text, $4, $6, n, n, CASE WHEN a = 'DB' THEN v ELSE 0 END, CASE WHEN a = 'CR' THEN v ELSE 0 END,
           CASE WHEN a IN ('DB', 'CR') THEN '' ELSE coalesce(x[1], '') END, CASE WHEN a IN ('DB', 'CR') THEN '' ELSE coalesce(x[2], '') END,
           coalesce(nullif(x[3], ''), '0')::numeric, x[4], x[4], x[5], x[6], x[7],
           (SELECT e."CUOTA" FROM "PRSTMSENC" e WHERE e."IdKatios" = $1 AND e."IdDiario" = $4 AND e."IdEncabezado" = $6 LIMIT 1)
    FROM (SELECT (xpath('/*/@NOMBRE', d))[1]::text AS n, upper((xpath('/*/@ACCION', d))[1]::text) AS a,
                 CASE WHEN (xpath('/*/@VALOR', d))[1]::text ~ '^-?[0-9.]+$' THEN (xpath('/*/@VALOR', d))[1]::text::numeric ELSE 0 END AS v,
                 ARRAY[(xpath('/*/@VALOR', d))[1]::text, (xpath('/*/@VALORA', d))[1]::text, (xpath('/*/@VALORG', d))[1]::text,
                       (xpath('/*/@IDCUENTA', d))[1]::text, (xpath('/*/@NDOCT', d))[1]::text, (xpath('/*/@TDOCT', d))[1]::text,
                       (xpath('/*/@MEMO', d))[1]::text] AS x
          FROM unnest(xpath('/DETALLES/DETALLE', $5::xml)) d) l;
END $$;

-- SP_INSUPDPRSTMConcepto (FRNKatios.prestamosConcepto_InsertUpdate): each CONCEPTO of
-- <CONCEPTOS><CONCEPTO NOMBRE SIGLA SC PAGADO TOTAL VALOR/></CONCEPTOS> written on the loan, a
-- concept it already has updated by its name (an attribute left out keeps its value).
CREATE OR REPLACE PROCEDURE "SP_INSUPDPRSTMConcepto"("IdKatios" varchar, "IdPrestamo" numeric, "XConceptos" text) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE
    x xml;
    a text[];
BEGIN
    FOREACH x IN ARRAY xpath('//CONCEPTO', $3::xml) LOOP
        a := ARRAY[(xpath('/*/@NOMBRE', x))[1]::text, (xpath('/*/@SIGLA', x))[1]::text, nullif((xpath('/*/@SC', x))[1]::text, ''),
                   nullif((xpath('/*/@PAGADO', x))[1]::text, ''), nullif((xpath('/*/@TOTAL', x))[1]::text, ''), nullif((xpath('/*/@VALOR', x))[1]::text, '')];
        CONTINUE WHEN a[1] IS NULL;
        INSERT INTO "ConceptosxFondo" AS c ("IdKatios", "IdPrestamo", "NOMBRE", "SIGLA", "SC", "PAGADO", "TOTAL", "VALOR")
        VALUES ($1, $2, a[1], a[2], coalesce(a[3], '0')::numeric, coalesce(a[4], '0')::numeric, coalesce(a[5], '0')::numeric, coalesce(a[6], '0')::numeric)
        ON CONFLICT ("IdKatios", "IdPrestamo", "NOMBRE") DO UPDATE SET "SIGLA" = coalesce(a[2], c."SIGLA"),
            "SC" = coalesce(a[3]::numeric, c."SC"), "PAGADO" = coalesce(a[4]::numeric, c."PAGADO"),
            "TOTAL" = coalesce(a[5]::numeric, c."TOTAL"), "VALOR" = coalesce(a[6]::numeric, c."VALOR");
    END LOOP;
END $$;

-- SP_GETCONCEPTOS (FRNKatios.get_VConceptosPrestamo): the loan's concepts as CONCEPTOSXFONDO elements.
CREATE OR REPLACE FUNCTION "SP_GETCONCEPTOS"("IDKatios" varchar, "IdPrestamo" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "CONCEPTOSXFONDO", xmlattributes(c."NOMBRE" AS "NOMBRE", c."SIGLA" AS "SIGLA", c."SC" AS "SC", c."PAGADO" AS "PAGADO",
       c."TOTAL" AS "TOTAL", c."VALOR" AS "VALOR"))::text
FROM "ConceptosxFondo" c WHERE c."IdKatios" = $1 AND c."IdPrestamo"::text = $2 ORDER BY c."NOMBRE" $$;

-- SP_GETTRXPrestamosDetalleV4 (FRNKatios.prestamo_getTRXCuotaTrx): the loan's journal entries (TIPOTRX PR
-- unless reversed), each with the headers it posted on the loan (PrstmsEnc, by instalment, with their journal
-- entry, by which Extracto pairs a credit balance's 5001 and 5002) and their lines (Detalle), oldest first.
CREATE OR REPLACE FUNCTION "SP_GETTRXPrestamosDetalleV4"("IDKatios" varchar, "IdPrestamo" bigint, "Extracto" boolean DEFAULT false)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "Diario", xmlattributes(d."IdDiario" AS "IdDiario", d."IdTrx" AS "IdTrx", d."FechaEfectiva" AS "FechaEfectiva",
           d."Valor" AS "Valor", d."Memo" AS "Memo", d."Dato1" AS "Dato1", coalesce(d."Dato2", '') AS "Dato2", coalesce(d."TipoTrx", 'PR') AS "TIPOTRX"),
       (SELECT xmlagg(xmlelement(name "PrstmsEnc", xmlattributes(e."IdEncabezado" AS "IdEncabezado", e."IdTrx" AS "IdTrx", e."CUOTA" AS "CUOTA",
                   e."VALOR" AS "VALOR", e."SALDO" AS "SALDO", e."REFERENCIA" AS "REFERENCIA", e."IdDiario" AS "IdDiario"),
               (SELECT xmlagg(xmlelement(name "Detalle", xmlattributes(t."NombreCuenta" AS "NombreCuenta", t."Debito" AS "Debito",
                           t."Credito" AS "Credito", t."Valor" AS "Valor", t."Estado" AS "Estado", t."EAnterior" AS "EAnterior")) ORDER BY t."IdDetalle")
                  FROM "PrstmsDetalle" t WHERE t."IdKatios" = e."IdKatios" AND t."IdDiario" = e."IdDiario" AND t."IdEncabezado" = e."IdEncabezado"))
           ORDER BY e."IdEncabezado")
          FROM "PRSTMSENC" e WHERE e."IdKatios" = d."IdKatios" AND e."IdDiario" = d."IdDiario" AND e."IdProducto" = d."Cuenta"))::text
FROM "Diario" d WHERE d."IdKatios" = $1 AND d."Cuenta" = $2::text AND coalesce(d."TipoTrx", 'PR') <> 'RV' ORDER BY d."IdDiario" $$;

-- SP_ADDAMORTIZACIONVARPRSTMS (FRNKatios.addAmortizacionVar): one concept of an instalment of the
-- loan's variable schedule, replacing what the instalment had for it.
CREATE OR REPLACE PROCEDURE "SP_ADDAMORTIZACIONVARPRSTMS"("IdKatios" varchar, "IdPrestamo" bigint, "Cuota" integer, "FechaVencimiento" date,
    "Concepto" varchar, "Valor" numeric) LANGUAGE sql AS $$
INSERT INTO "AmortizacionVarPrstms" VALUES ($1, $2, $3, $4, $5, $6)
ON CONFLICT ("IdKatios", "IdPrestamo", "Cuota", "Concepto") DO UPDATE SET "FechaVencimiento" = EXCLUDED."FechaVencimiento", "Valor" = EXCLUDED."Valor" $$;

-- GetAmortizacionVarByNoCuota (RNPrestamo.getAmortizacionVarByNoCuota): an instalment of the variable
-- schedule as the XmlSerializer of Contable.DetalleVar reads it.
CREATE OR REPLACE FUNCTION "GetAmortizacionVarByNoCuota"("IDLorrinix" varchar, "IDPrestamo" varchar, "NoCuota" integer) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "DetalleVar", xmlelement(name "NoCuota", a."Cuota"), xmlelement(name "FechaVencimiento", to_char(max(a."FechaVencimiento"), 'YYYY/MM/DD')),
       xmlelement(name "conceptos", xmlagg(xmlelement(name "ConceptoDetalle", xmlelement(name "concepto", a."Concepto"),
           xmlelement(name "valor", trim(to_char(a."Valor", 'FM999999999990.##')))))))::text
FROM "AmortizacionVarPrstms" a WHERE a."IdKatios" = $1 AND a."IdPrestamo"::text = $2 AND a."Cuota" = $3 GROUP BY a."Cuota" $$;

-- SP_ADDAMORTIZACIONDESEMBOLSO (FRNKatios.insertAmortizacion): one instalment of a disbursed loan.
CREATE OR REPLACE PROCEDURE "SP_ADDAMORTIZACIONDESEMBOLSO"("IdLorrinix" varchar, "IdPrestamo" numeric, "TipoDocumento" varchar, "NoDocumento" varchar,
    "Banco" varchar, "CuentaBancaria" varchar, "Dias" integer, "ValorNegociacion" numeric, "ValorFondoR" numeric, "ValorCostos" numeric,
    "ValorIngreso" numeric, "Cuota" integer, "FechaVencimiento" date, "CapitalAlVencimiento" numeric, "IdDiario" varchar DEFAULT NULL) LANGUAGE sql AS $$
INSERT INTO "AmortizacionDesembolso" ("IdKatios", "IdPrestamo", "IdDiario", "TipoDocumento", "NoDocumento", "Banco", "CuentaBancaria", "Dias",
    "ValorNegociacion", "ValorFondoR", "ValorCostos", "ValorIngreso", "Cuota", "FechaVencimiento", "CapitalAlVencimiento")
VALUES (trim($1), $2, $15, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14) $$;

-- SP_CALCULAEPAGO (FRNKatios.updEstadoTRX): the loan's payment state from its balances: CANCELADO once
-- disbursed and its capital paid, MORA with instalments overdue, else ALDIA.
CREATE OR REPLACE PROCEDURE "SP_CALCULAEPAGO"("IDKATIOS" varchar, "PRESTAMO" varchar) LANGUAGE sql AS $$
UPDATE "Prestamos" SET "EstadoPago" = CASE WHEN "SaldoDesembolsado" > 0 AND coalesce("SaldoCapital", 0) <= 0 THEN 'CANCELADO'
                                           WHEN coalesce("Cvencidas", 0) > 0 THEN 'MORA' ELSE 'ALDIA' END
WHERE "IdKatios" = $1 AND "IdPrestamo"::text = $2 $$;

-- SP_UPDPRESTAMO (FRNKatios.prestamos_upd): the loan's conditions and state as the engine holds them.
CREATE OR REPLACE PROCEDURE "SP_UPDPRESTAMO"("IdKatios" varchar, "NDoc" varchar, "TDoc" varchar, "IdPrestamo" bigint, "Descripcion" varchar,
    "IdTipoPrestamo" varchar, "PIncoporacion" numeric, "FechaCreacion" date, "FechaInicial" date, "FechaDesembolso" date,
    "CapitalSolicitado" numeric, "CapitalInicial" numeric, "Interes" numeric, "Plazo" integer, "ValorCuotaCorriente" numeric,
    "ValorCuotaTotal" numeric, "IdEstado" varchar, "Solidarios" text, "Producto" text, "Ctivo" numeric, "Linea" varchar, "CExtras" text,
    "Empresa" varchar, "Asociado1" varchar, "Asociado2" varchar, "Asociado3" varchar, "TDocPagaduria" varchar, "NDocPagaduria" varchar,
    "TDocFondeador" varchar, "NDocForndedador" varchar, "Solicitud" varchar, "SubEstado" varchar, "PGCodigo" varchar, "OFCodigo" numeric,
    "KAsociada" varchar, "Comercial" varchar, "Parametros" text, "DiasIncorporacion" integer, "MetodoIncorporacion" text,
    "IdProyectoVenta" varchar, "CodCtivoCompra" numeric DEFAULT NULL, "CtivoCompra" varchar DEFAULT NULL, "IdCuentaOrden" numeric DEFAULT NULL,
    "TDocEmpresa" varchar DEFAULT NULL, "NDocEmpresa" varchar DEFAULT NULL, "SaldoDesembolsado" numeric DEFAULT NULL,
    "FDMetodologiaPagoFond" varchar DEFAULT NULL, "FDCuentaRecaudoFond" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "Prestamos" p SET "NDoc" = $2, "TDoc" = $3, "Descripcion" = $5, "IdTipoPrestamo" = $6, "PIncorporacion" = $7, "FechaCreacion" = $8,
        "FechaInicial" = $9, "FechaDesembolso" = $10, "CapitalSolicitado" = $11, "CapitalInicial" = $12, "Interes" = $13, "Plazo" = $14,
        "ValorCuotaCorriente" = $15, "ValorCuotaTotal" = $16, "IdEstado" = $17, "Solidarios" = $18, "Producto" = $19, "Ctivo" = $20,
        "Linea" = $21, "CExtras" = $22, "Empresa" = $23, "Asociado1" = $24, "Asociado2" = $25, "Asociado3" = $26, "TDocPagaduria" = $27,
        "NDocPagaduria" = $28, "TDocFondeador" = $29, "NDocFondeador" = $30, "Solicitud" = $31, "SubEstado" = $32, "PGCodigo" = $33,
        "OFCodigo" = $34, "KAsociada" = $35, "Comercial" = $36, "Parametros" = $37, "DiasIncorporacion" = $38, "MetodoIncorporacion" = $39,
        "IdProyectoVenta" = $40, "CodCtivoCompra" = $41, "CtivoCompra" = $42, "IdCuentaOrden" = $43, "TDocEmpresa" = $44, "NDocEmpresa" = $45,
        "SaldoDesembolsado" = coalesce($46, p."SaldoDesembolsado"), "FDMetodologiaPagoFond" = coalesce($47::numeric, -1), "FDCuentaRecaudoFond" = $48
    WHERE p."IdKatios" = $1 AND p."IdPrestamo" = $4;
    IF NOT FOUND THEN RAISE EXCEPTION 'El prestamo % no existe', $4; END IF;
    CALL "PrestamoEncabezadoCaja"($1, $4);
END $$;

-- SP_UPDPRESTAMOSSALDOS (FRNKatios.prestamos_updSaldosP): the loan's balances after a transaction.
CREATE OR REPLACE PROCEDURE "SP_UPDPRESTAMOSSALDOS"("IdKatios" varchar, "IdPrestamo" bigint, "Ctivo" numeric, "Ccausadas" integer, "Cpagadas" integer,
    "Cvencidas" integer, "FechaUltimoPago" date, "CapitalVencido" numeric, "SaldoAFavor" numeric, "SCActual" numeric, "InteresesCapital" numeric,
    "SaldoCapital" numeric, "SCAK" numeric, "SCAI" numeric, "IMTOTAL" numeric, "KPAGADO" numeric, "IPAGADO" numeric,
    "SaldoEfectivo" numeric DEFAULT NULL, "SaldoTitulos" numeric DEFAULT NULL, "CPAGADASF" integer DEFAULT NULL,
    "SKFONDEADOR" numeric DEFAULT NULL, "BUSURA" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "Prestamos" p SET "Ccausadas" = $4, "Cpagadas" = $5, "Cvencidas" = $6, "FechaUltimoPago" = $7, "CapitalVencido" = $8,
        "SaldoAFavor" = $9, "SCActual" = $10, "InteresesCapital" = $11, "SaldoCapital" = $12, "SCAK" = $13, "SCAI" = $14,
        "IMTOTAL" = $15, "KPAGADO" = $16, "IPAGADO" = $17, "SaldoEfectivo" = $18, "SaldoTitulos" = $19, "CPagadasF" = $20,
        "SKFondeador" = $21, "BUSURA" = $22
    WHERE p."IdKatios" = $1 AND p."IdPrestamo" = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'El prestamo % no existe', $2; END IF;
    CALL "PrestamoEncabezadoCaja"($1, $2);
END $$;

-- SP_ADDSolicitudPropia (Movimiento.addSolicitudPropia): writes the application.
CREATE OR REPLACE PROCEDURE "SP_ADDSolicitudPropia"("IdKatios" varchar, "IdSolicitud" varchar, "Fecha" date, "Dias" double precision,
    "Valor" double precision, "PlazoInicial" integer, "ValorInicial" double precision, "Plazo" integer, "ValorCuota" double precision,
    "ValorAdmin" double precision, "Interes" double precision, "InteresInicial" double precision, "Producto" varchar, "ValorSeguro" double precision,
    "SEGFactor" double precision, "NDoc" varchar, "TDoc" varchar, "Solidarios" varchar, "Descripcion" varchar, "KAsociada" varchar,
    "Comercial" varchar, "PValorAdmin" double precision, "TipoDesembolso" varchar, "CuentaDesembolso" varchar, "XCARGOS" text,
    "PGCodigo" bigint DEFAULT NULL, "OFCodigo" bigint DEFAULT NULL, "parteSolicitud" text DEFAULT NULL, "IDTipoAmortizacion" text DEFAULT NULL,
    "ValorCuotaTotal" double precision DEFAULT NULL, "Segmento" integer DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(trim("NDoc"), '') = '' THEN RAISE EXCEPTION 'La solicitud no tiene solicitante'; END IF;
    INSERT INTO "SolicitudesxFondo" ("IdKatios", "IdSolicitud", "Fecha", "Dias", "Valor", "PlazoInicial", "ValorInicial", "Plazo", "ValorCuota",
        "ValorAdmin", "Interes", "InteresInicial", "Producto", "ValorSeguro", "SEGFactor", "NDoc", "TDoc", "Solidarios", "Descripcion", "KAsociada",
        "Comercial", "PValorAdmin", "TipoDesembolso", "CuentaDesembolso", "Cargos", "PGCodigo", "OFCodigo", "ParteSolicitud",
        "IDTipoAmortizacion", "ValorCuotaTotal", "Segmento")
    VALUES ($1, $2, coalesce($3, current_date), $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23,
        $24, $25, $26, $27, $28, $29, $30, $31);
END $$;

-- SP_DELCapturasDProducto / SP_ADDCapturasDProducto: the dynamic captures of an application, replaced.
CREATE OR REPLACE PROCEDURE "SP_DELCapturasDProducto"("IdKatios" varchar, "NoProducto" varchar, "IdPrestamo" numeric DEFAULT NULL) LANGUAGE sql AS $$
DELETE FROM "ValoresCapturasDinamicas" WHERE "IdKatios" = $1 AND "NoProducto" = $2 $$;
CREATE OR REPLACE PROCEDURE "SP_ADDCapturasDProducto"("IdKatios" varchar, "NoProducto" varchar, "IdCaptura" varchar, "Valor" varchar, "Descripcion" varchar) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "ValoresCapturasDinamicas" v SET "Valor" = $4, "Descripcion" = $5 WHERE v."IdKatios" = $1 AND v."NoProducto" = $2 AND v."IdCaptura" = $3;
    IF NOT FOUND THEN
        INSERT INTO "ValoresCapturasDinamicas" ("IdKatios", "NoProducto", "IdCaptura", "Valor", "Descripcion") VALUES ($1, $2, $3, $4, $5);
    END IF;
END $$;

-- SP_GETSolicitud (RNSolicitud.empresa_SolicitudID): the application with its state (Estado is the
-- SOLICITUDES process's substate, EstadoP its state) and its captures as <VCD .../>.
CREATE OR REPLACE FUNCTION "SP_GETSolicitud"("IdSolicitud" varchar, "IDKatios" varchar, "TipoEntidad" varchar DEFAULT NULL) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "SolicitudesxFondo", xmlattributes(s."IdKatios" AS "IdLorrinix", s."IdSolicitud" AS "IdSolicitud",
           to_char(s."Fecha", 'YYYY/MM/DD') AS "Fecha", s."Valor" AS "Valor", s."Plazo" AS "Plazo", s."ValorCuota" AS "ValorCuota", s."Interes" AS "Interes",
           s."Producto" AS "Producto", s."TDoc" AS "TDoc", s."NDoc" AS "NDoc", coalesce(s."Solidarios", '') AS "Solidarios", s."Descripcion" AS "Descripcion",
           s."KAsociada" AS "KAsociada", s."Comercial" AS "Comercial", s."Cargos" AS "Cargos", s."PGCodigo" AS "PGCodigo", s."OFCodigo" AS "OFCodigo",
           coalesce(s."VerificacionT", '<VERIFICACIONT/>') AS "VerificacionT", t."SubEstado" AS "Estado", t."Estado" AS "EstadoP",
           t."EstadoGeneral" AS "EstadoGeneral",
           -- Motor2 (OriginarRN, EjecutarProcesos): the conditions, the users it is assigned to and was last moved by,
           -- its payroll payer's NIT, code and kind of payroll, and its causes.
           s."Dias" AS "Dias", s."ValorAdmin" AS "ValorAdmin", s."ValorSeguro" AS "ValorSeguro", s."SEGFactor" AS "SEGFactor",
           coalesce(s."TipoDesembolso", '') AS "TipoDesembolso", coalesce(s."CuentaDesembolso", '') AS "CuentaDesembolso", coalesce(s."Cargos", '') AS "XCARGOS",
           coalesce(t."TDoc", '') AS "TDocFuncionario", coalesce(t."NDoc", '') AS "NDocFuncionario",
           coalesce(d."TDoc", t."TDoc", '') AS "TDocFuncionarioA", coalesce(d."NDoc", t."NDoc", '') AS "NDocFuncionarioA",
           coalesce(g."NDoc", '') AS "NDocJuridico", coalesce(g."CodigoPropio", '') AS "PGCodigoPropio", coalesce(g."Escalafon", 0) AS "PGEscalafon",
           coalesce(s."Causales", '<CAUSALES/>') AS "Causales"),
       (SELECT xmlagg(xmlelement(name "VCD", xmlattributes(v."IdCaptura" AS "IdCaptura", v."Valor" AS "ValorVCD", v."Descripcion" AS "DescripcionVCD")))
          FROM "ValoresCapturasDinamicas" v WHERE v."IdKatios" = s."IdKatios" AND v."NoProducto" = s."IdSolicitud"),
       xmlparse(content coalesce(s."Causales", '<CAUSALES/>')))::text
FROM "SolicitudesxFondo" s LEFT JOIN "TProcesos" t ON t."IDKatios" = s."IdKatios" AND t."IDProceso" = 'SOLICITUDES' AND t."Ctivo" = s."IdSolicitud"
LEFT JOIN LATERAL (SELECT x."TDoc", x."NDoc" FROM "TDetalleProcesos" x WHERE x."IDKatios" = s."IdKatios" AND x."IDProceso" = 'SOLICITUDES'
                     AND x."CTivo" = s."IdSolicitud" ORDER BY x."Id" DESC LIMIT 1) d ON true
LEFT JOIN "PagaduriaVF" g ON g."IdKatios" = s."IdKatios" AND g."CodigoPag" = s."PGCodigo"
WHERE s."IdKatios" = $2 AND s."IdSolicitud" = $1 $$;

-- SP_AddInstruccionGiro / SP_AddInstruccionGiroDetalle / SP_DelInstruccionGiroDetalle (RNSolicitud.addModDelInstruccionGiro).
CREATE OR REPLACE PROCEDURE "SP_AddInstruccionGiro"("IdKatios" varchar, "IdGiro" varchar, "TipoEntidad" varchar, "IdEntidad" varchar,
    "Valor" numeric, "Fecha" timestamp, "Proceso" varchar) LANGUAGE sql AS $$
INSERT INTO "InstruccionGiro" VALUES ($1, $2, $3, $4, coalesce($5, 0), $6, $7)
ON CONFLICT ("IdKatios", "IdGiro") DO UPDATE SET "TipoEntidad" = $3, "IdEntidad" = $4, "Valor" = coalesce($5, 0), "Fecha" = $6, "Proceso" = $7 $$;
CREATE OR REPLACE PROCEDURE "SP_AddInstruccionGiroDetalle"("IdKatios" varchar, "IdGiro" varchar, "IdGiroDetalle" varchar, "Valor" numeric,
    "Canal" varchar, "DetalleCanal" xml) LANGUAGE sql AS $$
INSERT INTO "InstruccionGiroDetalle" VALUES ($1, $2, coalesce(nullif($3, ''), (SELECT (count(*) + 1)::text FROM "InstruccionGiroDetalle" d WHERE d."IdKatios" = $1 AND d."IdGiro" = $2)),
    coalesce($4, 0), $5, $6)
ON CONFLICT ("IdKatios", "IdGiro", "IdGiroDetalle") DO UPDATE SET "Valor" = coalesce($4, 0), "Canal" = $5, "DetalleCanal" = $6 $$;
CREATE OR REPLACE PROCEDURE "SP_DelInstruccionGiroDetalle"("IdKatios" varchar, "IdGiro" varchar, "IdGiroDetalle" varchar) LANGUAGE sql AS $$
DELETE FROM "InstruccionGiroDetalle" WHERE "IdKatios" = $1 AND "IdGiro" = $2 AND "IdGiroDetalle" = $3 $$;

-- SP_GetInstruccionIdGiro (RNPrestamo.getInstruccionGirobySolicitud): an entity's instruction with its details.
CREATE OR REPLACE FUNCTION "SP_GetInstruccionIdGiro"("IdLorrinix" varchar, "TipoEntidad" varchar, "IdEntidad" varchar, "Proceso" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "InstruccionGiro", xmlattributes(g."IdGiro" AS "IdGiro", g."TipoEntidad" AS "TipoEntidad", g."IdEntidad" AS "IdEntidad",
           g."Valor" AS "Valor", to_char(g."Fecha", 'YYYY-MM-DD"T"HH24:MI:SS') AS "Fecha", g."Proceso" AS "Proceso"),
       (SELECT xmlagg(xmlelement(name "Detalle", xmlattributes(d."IdGiroDetalle" AS "IdGiroDetalle", d."Valor" AS "Valor", d."Canal" AS "Canal",
               d."DetalleCanal"::text AS "DetalleCanal", d."IdGiro" AS "IdGiro")) ORDER BY d."IdGiroDetalle")
          FROM "InstruccionGiroDetalle" d WHERE d."IdKatios" = g."IdKatios" AND d."IdGiro" = g."IdGiro"))::text
FROM "InstruccionGiro" g WHERE g."IdKatios" = $1 AND g."TipoEntidad" = $2 AND g."IdEntidad" = $3 AND g."Proceso" = $4 $$;

-- ----- demo rows of DEMO -----
UPDATE "Katios" SET "IURepresentante" = '80000001',
    "XMLConfigPagos" = '<CONFIGS><CONFIG CODIGO="MCVENC" VALOR="true"/><CONFIG CODIGO="ARMORA" VALOR="true"/><CONFIG CODIGO="CMORAT" VALOR="false"/></CONFIGS>'
WHERE "IdKatios" = 'DEMO' AND "XMLConfigPagos" IS NULL;

INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES
    ('DEMO', '0803', 'Consecutivo del diario', 0, 'SISTEMA'),
    ('DEMO', '0804', 'Consecutivo de cuentas de prestamo', 0, 'SISTEMA'),
    ('DEMO', '0055', 'Creacion de solicitud', 4, 'PROCESO'),
    ('DEMO', '0801', 'Creacion de prestamo', 4, 'PROCESO'),
    ('DEMO', '0802', 'Cambio de estado de prestamo', 4, 'PROCESO'),
    ('DEMO', '5006', 'Creacion del plan', 6, 'PROCESO'),
    ('DEMO', '0805', 'Desembolso de prestamo', 0, 'SISTEMA'),
    ('DEMO', '0806', 'Cambio de condiciones', 0, 'SISTEMA'),
    ('DEMO', '0810', 'Pago de cuota', 0, 'SISTEMA')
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

INSERT INTO "ProductosxFondo" ("IdKatios", "Nombre", "Tipo", "Ctivo", "Mora", "Clasificacion", "Linea", "Documentos", "XMLCC", "Trxs", "TrxsPPal", "xAPLPago", "PagoCuota", "PagoTotal", "ADICIONALES", "Pagos") VALUES
    ('DEMO', 'LIBRANZA', 'FIJA', 0, 2.5, 'CONSUMO', 'LIBRANZA',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/><DOC FORMA="WEB" NOMBRE="DESPRENDIBLE" DESCRIPCION="Desprendible de nomina"/><DOC FORMA="OFICINA" NOMBRE="PAGARE" DESCRIPCION="Pagare firmado"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO VENDER="true"><CUENTAS FILTRO="TIPO=''AHORROS''" VENDER="true"/></DESEMBOLSO></DEFINICION>',
     '<TRXS><TRX TRX="CATEGORIAPRESTAMO" VALOR="1411"/><TRX TRX="DESEMBOLSO" TIPO="FINAL" IDTRX="0805">'
     || '<CTA OP="DB" Categoria="/XMLVALORES/PRESTAMO/ENCABEZADO/IdPrestamo" Valor="/XMLVALORES/PARAMETROS/ATR[@ID=''Valor'']" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/>'
     || '<CTA OP="CR" Categoria="/XMLVALORES/PRESTAMO/DIARIO/@IDCUENTADDESEMBOLSO" Valor="/XMLVALORES/PARAMETROS/ATR[@ID=''Valor'']" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/></TRX>'
     || '<TRX TRX="PAGO" TIPO="PROPIO" METODO="0" IDTRX="0810">'
     || '<CTA OP="DB" Categoria="/XMLVALORES/PRESTAMO/Pagos/Pago/@Cuenta" Valor="/XMLVALORES/PARAMETROS/ATR[@ID=''Valor'']" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/>'
     || '<CTA OP="CR" Categoria="/XMLVALORES/PRESTAMO/ENCABEZADO/IdPrestamo" Valor="sum*/XMLVALORES/PRESTAMO/DIARIO/TOTALES/TOTAL[@NOMBRECUENTA=''KPAGADO'']/@VALOR" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/>'
     || '<CTA OP="CR" Categoria="1101" Valor="sum*/XMLVALORES/PRESTAMO/DIARIO/TOTALES/TOTAL[@NOMBRECUENTA=''IPAGADO'']/@VALOR" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/>'
     || '<CTA OP="CR" Categoria="1102" Valor="sum*/XMLVALORES/PRESTAMO/DIARIO/TOTALES/TOTAL[@NOMBRECUENTA=''SaldoAFavor'']/@VALOR" TDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/TDOC" NDocT="/XMLVALORES/PRESTAMO/ENCABEZADO/NDOC"/></TRX></TRXS>',
     '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/><TRX TRX="CAMBIOESTADO" IDTRX="0802"/><TRX TRX="PAGOCLIENTE" IDTRX="0810"/><TRX TRX="DESEMBOLSO" IDTRX="0805"/><TRX TRX="CAMBIODECONDICIONES" IDTRX="0806"/></TRXS>',
     '<PAGOS USURA="1" ORDEN="MORA,INTERES,CAPITAL"><POLITICAS><TIPO NOMBRE="DURANTE"><POLITICA NOMBRE="APAGOVEN"/><POLITICA NOMBRE="APAGOACT"/><POLITICA NOMBRE="APAGOFUT"/><POLITICA NOMBRE="ASFAVOR"/></TIPO></POLITICAS><VALORES><VALOR NOMBRE="NOCUOTASFAVOR" VALOR="3"/><VALOR NOMBRE="REFERENCIAS"><REFERENCIA NOMBRE="Convenio Banco Demo" CODIGO="7701234" TIPO="BANCO"/><REFERENCIA NOMBRE="Pago en linea" CODIGO="PSE-DEMO" TIPO="PSE"/></VALOR></VALORES></PAGOS>',
     '<PGCUOTA><PCUOTA NOMBRE="Capital" SIGLA="K" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="2"/><PCUOTA NOMBRE="Interes" SIGLA="I" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="1"/></PGCUOTA>',
     '<PGTOTAL><PTOTAL NOMBRE="Capital"/><PTOTAL NOMBRE="Intereses"/></PGTOTAL>',
     '<ADICIONALES><TEXTOS><TEXTO ID="AUTORIZACION">Autorizo el descuento de la cuota por nomina</TEXTO></TEXTOS></ADICIONALES>',
     '<REGLAS><Regla ID="MTAMORA" Valor="1"/><Regla ID="NOCUOTASAFAVOR" Valor="0"/></REGLAS>'),
    ('DEMO', 'MICROCREDITO', 'FIJA', 0, 2.0, 'MICROCREDITO', 'MICRO',
     '<RESPUESTA><DOC FORMA="WEB" NOMBRE="CEDULA" DESCRIPCION="Copia de la cedula"/></RESPUESTA>',
     '<DEFINICION><DESEMBOLSO><CUENTAS FILTRO="TIPO=''CORRIENTE''"/></DESEMBOLSO></DEFINICION>',
     '<TRXS/>', '<TRXS><TRX TRX="CREARPRESTAMO" IDTRX="0801"/></TRXS>', '<PAGOS USURA="0"/>',
     '<PGCUOTA><PCUOTA NOMBRE="Capital" SIGLA="K" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="2"/><PCUOTA NOMBRE="Interes" SIGLA="I" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="1"/></PGCUOTA>',
     '<PGTOTAL><PTOTAL NOMBRE="Capital"/><PTOTAL NOMBRE="Intereses"/></PGTOTAL>', '<ADICIONALES/>',
     '<REGLAS><Regla ID="MTAMORA" Valor="1"/><Regla ID="NOCUOTASAFAVOR" Valor="0"/></REGLAS>')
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
    "Calificacion"         varchar(10),  -- Motor2 (OriginarRN): the person's bureau score, read as PER/@CALIFICACION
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
    "Identidad"            text,          -- the identity check's last answer (Upd_ValIdentidad)
    "IdLorrinix"           varchar(20),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- RenveRex's getPersonasCTA reads the persons under the name PERSONA.
CREATE OR REPLACE VIEW "PERSONA" AS SELECT * FROM "Personas";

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
    "IdLorrinix"    varchar(20),
    "Celular"       varchar(30),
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
    "IdDinamica"  varchar(50),    -- ServGenerales RNGral.CRUDGuardarPerxTipoDef: the dynamic field the detail asks for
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
    "IdLorrinix"       varchar(20),    -- M3 crearRolPersona (CROL): the person's role looked up by it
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

-- SP_ComercialesLista (RenveRex FRNKatios.Comerciales_lista, ServGenerales RNGral): the company's
-- sales agents as Comerciales elements (estado 1 active), by name or document (BUSQUEDA), office,
-- state and a product their office sells, each filter when given.
CREATE OR REPLACE FUNCTION "SP_ComercialesLista"("IDKATIOS" varchar, "BUSQUEDA" varchar DEFAULT '', "OFICINA" varchar DEFAULT '',
    "Estado" varchar DEFAULT '', "Producto" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "Comerciales", xmlattributes(c."TDoc" AS "TDoc", c."NDoc" AS "NDoc", p."Nombres" AS "Nombre",
                      c."codOficina" AS "codOficina", o."OFNombre" AS "Oficina", CASE WHEN c."Estado" THEN 1 ELSE 0 END AS "estado",
                      c."Cargo" AS "Cargo", c."PComision" AS "PComision"))
    FROM "Comerciales" c JOIN "Personas" p ON p."IdKatios" = c."IdKatios" AND p."TDoc" = c."TDoc" AND p."NDoc" = c."NDoc"
    LEFT JOIN "Oficinas" o ON o."IdKatios" = c."IdKatios" AND o."OFCodigo" = c."codOficina"
    WHERE c."IdKatios" = $1
      AND (coalesce($2, '') = '' OR p."Nombres" ILIKE '%' || $2 || '%' OR c."NDoc" LIKE $2 || '%')
      AND (coalesce($3, '') IN ('', '0') OR c."codOficina"::text = $3
           OR EXISTS (SELECT 1 FROM "OficinasXComercial" x WHERE x."IdKatios" = c."IdKatios" AND x."TDoc" = c."TDoc" AND x."NDoc" = c."NDoc" AND x."OFCodigo"::text = $3))
      AND (coalesce($4, '') = '' OR (CASE WHEN c."Estado" THEN '1' ELSE '0' END) = $4)
      AND (coalesce($5, '') = '' OR o."Productos" LIKE '%' || $5 || '%')
    ORDER BY p."Nombres"
$$;

-- ===================================================================================================
-- Cash desk and accounts (renverex): the company's accounts and their balances (Cuentas, the line
-- data of a bank or card account in CuentasLinea), the lines that each journal entry posts on them
-- (Detalle, and ContaENC/ContaDetalle for the postings made inside the entry's transaction), the
-- chart of accounts (PUC1) and the error texts that Globales.ArmarRtaError answers with (Errores).
-- Callers: RenveRex (Caja, Movimiento, Cuenta, ListaCuentas, Globales), WE8Generales (RNDiario).
-- ===================================================================================================

-- An account: its nature comes from the first digit of Categoria (1, 5-8 debit; 2, 4, 9 credit);
-- Saldo is moved by each posting (Cuenta.Credito/Debito).
CREATE TABLE IF NOT EXISTS "Cuentas" (
    "IdKatios"         varchar(20)   NOT NULL,
    "IdCuenta"         bigint        NOT NULL,
    "Categoria"        varchar(20),
    "Nombre"           varchar(100),
    "Saldo"            numeric(18,2) NOT NULL DEFAULT 0,
    "Ref1"             varchar(100),
    "Ref2"             varchar(100),
    "Ref3"             varchar(100),
    "Ref4"             varchar(100),
    "Ref5"             varchar(100),
    "Numero"           varchar(50),
    "FechaInicial"     timestamp,
    "SaldoInicial"     numeric(18,2) DEFAULT 0,
    "Moneda"           varchar(20)   DEFAULT 'COPESO',
    "CuentaConversion" varchar(50),
    "Tipo"             varchar(30),
    "UltTasa"          numeric(18,6) DEFAULT 1,
    "UltCosto"         numeric(18,6) DEFAULT 0,
    "TDoc"             varchar(30),
    "NDoc"             varchar(30),
    "Estado"           varchar(20)   DEFAULT 'Abierta',
    "CtaContable"      varchar(30),
    "KAsociada"        varchar(30),
    "IdUsuario"        varchar(50),
    "IdLorrinix"       varchar(20)  ,
    PRIMARY KEY ("IdKatios", "IdCuenta")
);

-- The line of a bank or card account (by its Numero): totals and dates read by Cuenta.
CREATE TABLE IF NOT EXISTS "CuentasLinea" (
    "IdKatios"      varchar(20) NOT NULL,
    "Numero"        varchar(50) NOT NULL,
    "IdNomConexion" varchar(50),
    "DescGeneral"   varchar(200),
    "Tipo"          varchar(30),
    "Nombre"        varchar(100),
    "Banco"         varchar(100),
    "FechaActual"   timestamp,
    "FechaPago"     timestamp,
    "Disponible"    numeric(18,2) DEFAULT 0,
    "Canje"         numeric(18,2) DEFAULT 0,
    "Total"         numeric(18,2) DEFAULT 0,
    "Variable1"     numeric(18,2) DEFAULT 0,
    "Moneda"        varchar(20),
    "IdConexion"    varchar(50),
    "Conexion"      varchar(100),
    "NomCuenta"     varchar(100),
    "IdPlantilla"   varchar(50),
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IdKatios", "Numero")
);

-- SP_GETDETCUENTAS (FRNKatios.getDetalleCuenta): the company's accounts of that number (Cuenta, -1 for
-- none) or whose name holds the text searched, with their balances.
CREATE OR REPLACE FUNCTION "SP_GETDETCUENTAS"("IDKatios" varchar, "Nombre" varchar, "Cuenta" integer)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Cuentas", xmlattributes(c."IdCuenta" AS "IdCuenta", c."Nombre" AS "Nombre", c."Categoria" AS "Categoria",
                      c."Tipo" AS "Tipo", c."Numero" AS "Numero", c."SaldoInicial" AS "SaldoInicial", c."Saldo" AS "Saldo", c."Estado" AS "Estado"))
    FROM "Cuentas" c WHERE c."IdKatios" = $1 AND (c."IdCuenta" = $3 OR ($3 = -1 AND c."Nombre" ILIKE '%' || $2 || '%'))
    ORDER BY c."IdCuenta"
$$;

-- One line of a journal entry on an account (DBCR 1 credit, 2 debit), written by Cuenta.Actualizar.
CREATE TABLE IF NOT EXISTS "Detalle" (
    "IdDetalle"   bigserial PRIMARY KEY,
    "IdKatios"    varchar(20) NOT NULL,
    "IdDiario"    bigint      NOT NULL,
    "IdCuenta"    bigint      NOT NULL,
    "DBCR"        integer,
    "Valor"       numeric(18,2) DEFAULT 0,
    "Debito"      numeric(18,2) DEFAULT 0,
    "Credito"     numeric(18,2) DEFAULT 0,
    "CtoPromedio" numeric(18,6) DEFAULT 0,
    "Retoma"      varchar(30),
    "IdLorrinix"  varchar(20)
);

-- The accounting header of a journal entry (Movimiento.Ejecutar, ejecutarTransaccionContabilidad)
-- and its lines on the accounts (Cuenta.Actualizar with the entry's command).
CREATE TABLE IF NOT EXISTS "ContaENC" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdEncabezado" bigint      NOT NULL DEFAULT 0,
    "IdDiario"     bigint      NOT NULL,
    "IdTrx"        varchar(20),
    "Valor"        numeric(18,2) DEFAULT 0,
    "Saldo"        numeric(18,2) DEFAULT 0,
    "Referencia"   varchar(256),
    "CodCtivo"     integer,
    "Ctivo"        bigint,
    "IdProducto"   varchar(50),
    "IdLorrinix"   varchar(20),
    PRIMARY KEY ("IdKatios", "IdDiario", "IdEncabezado")
);
CREATE TABLE IF NOT EXISTS "ContaDetalle" (
    "IdDetalle"      bigserial PRIMARY KEY,
    "IdKatios"       varchar(20) NOT NULL,
    "IdEncabezado"   bigint      DEFAULT 0,
    "IdCuenta"       bigint      NOT NULL,
    "Valor"          numeric(18,2) DEFAULT 0,
    "Debito"         numeric(18,2) DEFAULT 0,
    "Credito"        numeric(18,2) DEFAULT 0,
    "NDocT"          varchar(30),
    "TDocT"          varchar(30),
    "Memo"           varchar(256),
    "NombreCuenta"   varchar(100),
    "CuentaContable" varchar(30),
    "Estado"         varchar(20) DEFAULT '',
    "Retoma"         varchar(30),
    "IdDiario"       bigint,        -- as ContaENC's, joined with it (FRNKatios.get_DetalleContabilidad, a journal entry's reversal)
    "IDPrestamo"     varchar(30),
    "IdLorrinix"     varchar(20)
);

-- The chart of accounts by plan (Nombre: PERSONAL, SFD, CORP): Nivel is the level of the row
-- (1 class ... 4 subaccount) and Pre its parent level, as FOR XML EXPLICIT reads them.
CREATE TABLE IF NOT EXISTS "PUC1" (
    "Nombre"      varchar(20) NOT NULL,
    "Nivel"       integer     NOT NULL,
    "Pre"         integer,
    "Clase"       varchar(2)  NOT NULL,
    "Grupo"       varchar(2)  NOT NULL DEFAULT '',
    "Cuenta"      varchar(2)  NOT NULL DEFAULT '',
    "SubCuenta"   varchar(2)  NOT NULL DEFAULT '',
    "Descripcion" varchar(100),
    "Nombre1"     varchar(100),
    "Nombre2"     varchar(100),
    PRIMARY KEY ("Nombre", "Clase", "Grupo", "Cuenta", "SubCuenta")
);

-- Error texts by code (Globales loads them once: Select * from Errores for xml auto).
CREATE TABLE IF NOT EXISTS "Errores" (
    "CodError"    varchar(10) PRIMARY KEY,
    "Descripcion" varchar(200) NOT NULL
);

-- Holidays: one row a day, as text (Ano '2026', Mes '01', Dia '06'), read by NFestivos
-- (SP_GETFestivos), FRNKatios (the month's holidays) and M3 (getDiasFestivos).
CREATE TABLE IF NOT EXISTS "DiasFestivos" (
    "Ano"         varchar(4)  NOT NULL,
    "Mes"         varchar(2)  NOT NULL,
    "Dia"         varchar(2)  NOT NULL,
    "Descripcion" varchar(100),
    PRIMARY KEY ("Ano", "Mes", "Dia")
);

-- Associates of a company by group (TipoAsociado), persons of Personas with their own data
-- fields (DS1-DS5 text, DN1-DN5 numbers), and the template that names those fields for a group
-- (NAsociado, NPersona.empresa_get_AsociadoxID).
CREATE TABLE IF NOT EXISTS "Asociados" (
    "IdKatios"     varchar(20) NOT NULL,
    "TipoAsociado" varchar(20) NOT NULL,
    "TDoc"         varchar(5)  NOT NULL,
    "NDoc"         varchar(30) NOT NULL,
    "DS1"          varchar(200),
    "DS2"          varchar(200),
    "DS3"          varchar(200),
    "DS4"          varchar(200),
    "DS5"          varchar(200),
    "DN1"          numeric(18,2) DEFAULT 0,
    "DN2"          numeric(18,2) DEFAULT 0,
    "DN3"          numeric(18,2) DEFAULT 0,
    "DN4"          numeric(18,2) DEFAULT 0,
    "DN5"          numeric(18,2) DEFAULT 0,
    "IdLorrinix"   varchar(20),
    PRIMARY KEY ("IdKatios", "TipoAsociado", "TDoc", "NDoc")
);
CREATE TABLE IF NOT EXISTS "PlantillasxAsociado" (
    "IdKatios"     varchar(20) NOT NULL,
    "TipoAsociado" varchar(20) NOT NULL,
    "Campo"        varchar(10) NOT NULL,
    "Descripcion"  varchar(100),
    "IdLorrinix"   varchar(20),
    PRIMARY KEY ("IdKatios", "TipoAsociado", "Campo")
);

-- The extra data of a journal entry (NDiario.registrarDetalleTRX, Movimiento's state changes).
CREATE TABLE IF NOT EXISTS "DetalleRegistroTRX" (
    "Id"         bigserial PRIMARY KEY,
    "IdKatios"   varchar(20) NOT NULL,
    "IdDiario"   bigint      NOT NULL,
    "DIDesc1"    varchar(500),
    "DIDesc2"    varchar(500),
    "DIDesc3"    varchar(500),
    "DIDesc4"    varchar(500),
    "DIDesc5"    varchar(500),
    "DIFecha1"   timestamp,
    "DIFecha2"   timestamp,
    "DIFecha3"   timestamp,
    "DIValorR1"  numeric(18,2),
    "DIValorR2"  numeric(18,2),
    "DIValorR3"  numeric(18,2),
    "DIValorE1"  integer,
    "DIValorE2"  integer,
    "DIValorE3"  integer,
    "DIRef1"     varchar(200),
    "DIRef2"     varchar(200),
    "DITipoReg"  varchar(30),
    "IdLorrinix" varchar(20)
);

-- ----- procedures (holidays, associates, journal detail) -----

-- SP_GETFestivos (NFestivos.get_Festivos): every holiday as a Festivos element, oldest first.
CREATE OR REPLACE FUNCTION "SP_GETFestivos"() RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "Festivos", xmlattributes(
           to_char(make_date(f."Ano"::int, f."Mes"::int, f."Dia"::int), 'YYYY-MM-DD"T"00:00:00') AS "Fecha",
           f."Ano" AS "Anio", f."Mes" AS "Mes", f."Dia" AS "Dia", f."Descripcion" AS "Descripcion"))::text
FROM "DiasFestivos" f ORDER BY f."Ano", f."Mes", f."Dia" $$;

-- The ASOCIADOS element of an associate: the person's attributes (Personas) and its own fields.
CREATE OR REPLACE FUNCTION "ASO_Elemento"(a "Asociados") RETURNS text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "ASOCIADOS", xmlattributes(a."IdKatios" AS "IdLorrinix", a."TDoc" AS "TDoc", a."NDoc" AS "NDoc",
           p."Nombres" AS "Nombres", p."Email" AS "Email", p."Celular" AS "Celular", p."Estado" AS "Estado",
           p."TipoPersona" AS "TipoPersona", p."NOMBRECORTO" AS "NOMBRECORTO", a."TipoAsociado" AS "TipoAsociado",
           a."DS1" AS "DS1", a."DS2" AS "DS2", a."DS3" AS "DS3", a."DS4" AS "DS4", a."DS5" AS "DS5",
           a."DN1" AS "DN1", a."DN2" AS "DN2", a."DN3" AS "DN3", a."DN4" AS "DN4", a."DN5" AS "DN5"))::text
FROM "Personas" p WHERE p."IdKatios" = a."IdKatios" AND p."TDoc" = a."TDoc" AND p."NDoc" = a."NDoc" $$;

-- SP_GETAsociadosxGrupo (NAsociado.AsociadosxGrupo): the associates of a group, by name.
CREATE OR REPLACE FUNCTION "SP_GETAsociadosxGrupo"("TASOCIADO" varchar, "IDLorrinix" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT "ASO_Elemento"(a) FROM "Asociados" a JOIN "Personas" p ON p."IdKatios" = a."IdKatios" AND p."TDoc" = a."TDoc" AND p."NDoc" = a."NDoc"
WHERE a."IdKatios" = "IDLorrinix" AND a."TipoAsociado" = "TASOCIADO" ORDER BY p."Nombres" $$;

-- SP_GETPersonasxID (NPersona.empresa_get_AsociadoxID): the associate with that document.
CREATE OR REPLACE FUNCTION "SP_GETPersonasxID"("TDOC" varchar, "NDOC" varchar, "IDKatios" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT "ASO_Elemento"(a) FROM "Asociados" a WHERE a."IdKatios" = "IDKatios" AND a."TDoc" = "TDOC" AND a."NDoc" = "NDOC" LIMIT 1 $$;

-- SP_GETPlantillaXAsociado (NAsociado.PlantillasXAsociado): the fields a group's associates use.
CREATE OR REPLACE FUNCTION "SP_GETPlantillaXAsociado"("TASOCIADO" varchar, "IDLorrinix" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PlatillaxAsociado", xmlattributes(t."IdKatios" AS "IdLorrinix", t."TipoAsociado" AS "TipoAsociado",
           t."Campo" AS "Campo", t."Descripcion" AS "Descripcion"))::text
FROM "PlantillasxAsociado" t WHERE t."IdKatios" = "IDLorrinix" AND t."TipoAsociado" = "TASOCIADO" ORDER BY t."Campo" $$;

-- SP_ADDDetalleRegistroTRX (NDiario.registrarDetalleTRX): one detail row of a journal entry; the
-- entry must exist.
CREATE OR REPLACE PROCEDURE "SP_ADDDetalleRegistroTRX"("IdLorrinix" varchar, "IdDiario" bigint,
    "DIDesc1" varchar, "DIDesc2" varchar, "DIDesc3" varchar, "DIDesc4" varchar, "DIDesc5" varchar,
    "DIFecha1" timestamp, "DIFecha2" timestamp, "DIFecha3" timestamp,
    "DIValorR1" numeric, "DIValorR2" numeric, "DIValorR3" numeric,
    "DIValorE1" integer, "DIValorE2" integer, "DIValorE3" integer,
    "DIRef1" varchar, "DIRef2" varchar, "DITipoReg" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Diario" d WHERE d."IdKatios" = "SP_ADDDetalleRegistroTRX"."IdLorrinix"
                   AND d."IdDiario" = "SP_ADDDetalleRegistroTRX"."IdDiario") THEN
        RAISE EXCEPTION 'No existe la transaccion % del diario', "IdDiario";
    END IF;
    INSERT INTO "DetalleRegistroTRX" ("IdKatios", "IdDiario", "DIDesc1", "DIDesc2", "DIDesc3", "DIDesc4", "DIDesc5",
        "DIFecha1", "DIFecha2", "DIFecha3", "DIValorR1", "DIValorR2", "DIValorR3", "DIValorE1", "DIValorE2", "DIValorE3",
        "DIRef1", "DIRef2", "DITipoReg")
    VALUES ("IdLorrinix", "IdDiario", "DIDesc1", "DIDesc2", "DIDesc3", "DIDesc4", "DIDesc5",
        "DIFecha1", "DIFecha2", "DIFecha3", "DIValorR1", "DIValorR2", "DIValorR3", "DIValorE1", "DIValorE2", "DIValorE3",
        "DIRef1", "DIRef2", "DITipoReg");
END $$;

-- Audits (renverex): values that differ between what the system holds and what it should
-- (FRNKatios.insUpdDelValoresDiferentes, getAuditoriaGeneral), the status of the background
-- services (FRNKatios.getStatusServicio, NExportarA.UpdateStatusServicio), the novelties of loans
-- (Movimiento.registrarNovedad, FRNKatios.buscarNovedades) and the loan movements that a migration
-- brings in (FRNMigracion, FRNKatios.prestamosMovimientos_add / getPrstmsMovimientos).
CREATE TABLE IF NOT EXISTS "AuditoriaGen" (
    "IdAuditoria"  bigserial PRIMARY KEY,
    "IdKatios"     varchar(20) NOT NULL,
    "IdProducto"   varchar(50) NOT NULL,
    "TipoProducto" varchar(30) NOT NULL,
    "Concepto"     varchar(50) NOT NULL,
    "ValorActual"  varchar(200),
    "ValorReal"    varchar(200),
    "Tipo"         varchar(30) NOT NULL,
    "Status"       integer     DEFAULT 0,
    "Observacion"  varchar(500),
    "Fecha"        timestamp   DEFAULT now(),
    UNIQUE ("IdKatios", "IdProducto", "TipoProducto", "Concepto", "Tipo")
);
CREATE TABLE IF NOT EXISTS "StatusServicios" (
    "IDServicio"   varchar(50) PRIMARY KEY,
    "Descripcion"  varchar(200),
    "HilosActivos" integer     DEFAULT 0,
    "FechaAct"     timestamp,
    "Error"        varchar(500)
);
CREATE TABLE IF NOT EXISTS "Novedades" (
    "IdNovedad"      bigserial PRIMARY KEY,
    "IdKatios"       varchar(20) NOT NULL,
    "IdPrestamo"     bigint,
    "Tipo"           integer,
    "Estado"         varchar(20),
    "TipoGeneracion" integer,
    "TipoTercero"    integer,
    "Nombre"         varchar(500),
    "Fecha"          timestamp   DEFAULT now(),
    "IdLorrinix"     varchar(20)
);
CREATE TABLE IF NOT EXISTS "PRSTMSMovimientos" (
    "Id"          bigserial PRIMARY KEY,
    "IdKatios"    varchar(20) NOT NULL,
    "IdProceso"   varchar(20) NOT NULL DEFAULT '-1',
    "Ctivo"       varchar(30) NOT NULL,
    "Tipo"        varchar(20) NOT NULL,
    "SubTipo"     varchar(30),
    "Referencia"  varchar(100),
    "Fecha"       date        NOT NULL,
    "Valor"       numeric(18,2) DEFAULT 0,
    "CANTICIPADA" varchar(10),
    "Comprobante" varchar(30),
    "HONORARIOS"  numeric(18,2),
    "FECHAAPL"    varchar(30),
    "CUENTA"      varchar(30),
    "IdLorrinix"  varchar(20)
);

-- ----- procedures (audits, service status, novelties, processes, migration) -----

-- SP_AUDAuditoriaGen (FRNKatios.insUpdDelValoresDiferentes): keeps one audit row a product,
-- concept and type while its current and real values differ, and drops it once they agree;
-- answers the row as an AUD element (none when dropped).
CREATE OR REPLACE FUNCTION "SP_AUDAuditoriaGen"("IdKatios" varchar, "IdProducto" varchar, "TipoProducto" varchar, "Concepto" varchar,
    "ValorActual" varchar, "ValorReal" varchar, "Tipo" varchar, "Status" integer, "Observacion" varchar) RETURNS SETOF text
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF coalesce($5, '') = coalesce($6, '') THEN
        DELETE FROM "AuditoriaGen" a WHERE a."IdKatios" = $1 AND a."IdProducto" = $2 AND a."TipoProducto" = $3 AND a."Concepto" = $4 AND a."Tipo" = $7;
        RETURN;
    END IF;
    RETURN QUERY
    INSERT INTO "AuditoriaGen" AS a ("IdKatios", "IdProducto", "TipoProducto", "Concepto", "ValorActual", "ValorReal", "Tipo", "Status", "Observacion")
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9)
    ON CONFLICT ("IdKatios", "IdProducto", "TipoProducto", "Concepto", "Tipo") DO UPDATE SET
        "ValorActual" = EXCLUDED."ValorActual", "ValorReal" = EXCLUDED."ValorReal", "Status" = EXCLUDED."Status",
        "Observacion" = EXCLUDED."Observacion", "Fecha" = now()
    RETURNING xmlelement(name "AUD", xmlattributes(a."IdAuditoria" AS "IdAuditoria", a."IdProducto" AS "IdProducto",
        a."TipoProducto" AS "TipoProducto", a."Concepto" AS "Concepto", a."ValorActual" AS "ValorActual",
        a."ValorReal" AS "ValorReal", a."Tipo" AS "Tipo", a."Status" AS "Status", a."Observacion" AS "Observacion"))::text;
END $$;

-- SP_GetAuditoriaGen (FRNKatios.getAuditoriaGeneral): the company's audit rows of a type and
-- status, newest first, as AUD elements in one xml value.
CREATE OR REPLACE FUNCTION "SP_GetAuditoriaGen"("IdKatios" varchar, "Tipo" varchar, "Status" integer) RETURNS xml
LANGUAGE sql STABLE AS $$
SELECT xmlagg(xmlelement(name "AUD", xmlattributes(a."IdAuditoria" AS "IdAuditoria", a."IdProducto" AS "IdProducto",
        a."TipoProducto" AS "TipoProducto", a."Concepto" AS "Concepto", a."ValorActual" AS "ValorActual",
        a."ValorReal" AS "ValorReal", a."Tipo" AS "Tipo", a."Status" AS "Status", a."Observacion" AS "Observacion",
        to_char(a."Fecha", 'YYYY-MM-DD"T"HH24:MI:SS') AS "Fecha")) ORDER BY a."Fecha" DESC, a."IdAuditoria" DESC)
FROM "AuditoriaGen" a WHERE a."IdKatios" = $1 AND a."Tipo" = $2 AND a."Status" = $3 $$;

-- SP_ADDNovedad (Movimiento.registrarNovedad): a novelty of a loan; the loan id is required.
CREATE OR REPLACE PROCEDURE "SP_ADDNovedad"("IdLorrinix" varchar, "IdPrestamo" bigint, "Tipo" integer, "Estado" varchar,
    "TipoGeneracion" integer, "TipoTercero" integer, "Nombre" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF "IdPrestamo" IS NULL THEN
        RAISE EXCEPTION 'La novedad debe indicar el prestamo';
    END IF;
    INSERT INTO "Novedades" ("IdKatios", "IdPrestamo", "Tipo", "Estado", "TipoGeneracion", "TipoTercero", "Nombre")
    VALUES ("IdLorrinix", "IdPrestamo", "Tipo", "Estado", "TipoGeneracion", "TipoTercero", "Nombre");
END $$;

-- SP_BuscarNovedades (FRNKatios.buscarNovedades): the novelties whose name contains the text, of a
-- type, state and third-party type, recorded between two dates, as NOVEDAD elements.
CREATE OR REPLACE FUNCTION "SP_BuscarNovedades"("IdKatios" varchar, "Descripcion" varchar, "Tipo" integer, "Estado" integer,
    "FechaI" timestamp, "FechaF" timestamp, "TipoTercero" integer) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "NOVEDAD", xmlattributes(n."IdNovedad" AS "IdNovedad", n."IdPrestamo" AS "IdPrestamo", n."Tipo" AS "Tipo",
        n."Estado" AS "Estado", n."TipoTercero" AS "TipoTercero", n."Nombre" AS "Nombre",
        to_char(n."Fecha", 'YYYY-MM-DD"T"HH24:MI:SS') AS "Fecha"))::text
FROM "Novedades" n
WHERE n."IdKatios" = $1 AND n."Nombre" ILIKE '%' || coalesce($2, '') || '%' AND n."Tipo" = $3 AND n."Estado" = $4::text
  AND n."Fecha" >= $5 AND n."Fecha" < $6 + interval '1 day' AND n."TipoTercero" = $7
ORDER BY n."Fecha", n."IdNovedad" $$;

-- A process (ProcesosEA) as the row element that PrisaDex.ProcesosEA reads.
CREATE OR REPLACE FUNCTION "PRO_Fila"(p "ProcesosEA") RETURNS xml LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "row", xmlattributes(p."IdProceso" AS "IdProceso", p."IdKatios" AS "IdLorrinix", p."Data1" AS "Data1",
        p."IdPlantilla" AS "IdPlantilla", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", p."Estado" AS "Estado", p."Archivo" AS "Archivo",
        p."TipoArchivo" AS "TipoArchivo", p."TipoProceso" AS "TipoProceso",
        to_char(p."FechaI", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaInicio", to_char(p."FechaF", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaFinal",
        p."Avance" AS "Avance", p."NombreArchivo" AS "NombreArchivoE", p."TipoServicio" AS "TipoServicio", p."ErrDesc" AS "ErrDesc")) $$;

-- SP_UPDProcesoEA (NExportarA.updateProceso): a process's state, progress, files and error.
CREATE OR REPLACE PROCEDURE "SP_UPDProcesoEA"("Archivo" varchar, "IdKatios" varchar, "Estado" varchar, "IdProceso" integer,
    "TipoProceso" varchar, "FEchaF" timestamp, "Avance" integer, "nombreArchivo" varchar, "Error" varchar, "IdPlantilla" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "ProcesosEA" p SET "Archivo" = nullif(trim($1), ''), "Estado" = coalesce($3, p."Estado"), "TipoProceso" = coalesce($5, p."TipoProceso"),
        "FechaF" = $6, "Avance" = coalesce($7, p."Avance"), "NombreArchivo" = coalesce($8, p."NombreArchivo"), "ErrDesc" = $9,
        "IdPlantilla" = coalesce(nullif($10, ''), p."IdPlantilla")
    WHERE p."IdKatios" = $2 AND p."IdProceso" = $4;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'No existe el proceso %', $4;
    END IF;
END $$;

-- SP_GETProcesoEA (NExportarA.get_ProcesosxEstado): the company's processes in a state, of a
-- service type, oldest first.
CREATE OR REPLACE FUNCTION "SP_GETProcesoEA"("Estado" varchar, "IdKatios" varchar, "TipoServicio" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT "PRO_Fila"(p)::text FROM "ProcesosEA" p
WHERE p."IdKatios" = $2 AND p."Estado" = $1 AND coalesce(p."TipoServicio", '') = coalesce($3, '') ORDER BY p."IdProceso" $$;

-- SP_GETProcesoEAR (NExportarA.get_ProcesosServicioProcecos): the processes of a service type
-- that are still to run or running (neither finished nor failed).
CREATE OR REPLACE FUNCTION "SP_GETProcesoEAR"("IdKatios" varchar, "TipoServicio" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT "PRO_Fila"(p)::text FROM "ProcesosEA" p
WHERE p."IdKatios" = $1 AND coalesce(p."TipoServicio", '') = coalesce($2, '') AND coalesce(p."Estado", '') NOT IN ('TERMINADO', 'ERROR')
ORDER BY p."IdProceso" $$;

-- SP_GETProcesoOEA (NExportarA.getOProcesoEA): one process by its id.
CREATE OR REPLACE FUNCTION "SP_GETProcesoOEA"("Proceso" varchar, "IdKatios" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT "PRO_Fila"(p)::text FROM "ProcesosEA" p WHERE p."IdKatios" = $2 AND p."IdProceso"::text = $1 $$;

-- SP_GETProcesoVencidas (NExportarA.get_ProcesosServicioVencidas): the processes started more than
-- a day ago that have not finished, in one xml value.
CREATE OR REPLACE FUNCTION "SP_GETProcesoVencidas"("IdKatios" varchar) RETURNS xml
LANGUAGE sql STABLE AS $$
SELECT xmlagg("PRO_Fila"(p) ORDER BY p."IdProceso") FROM "ProcesosEA" p
WHERE p."IdKatios" = $1 AND coalesce(p."Estado", '') NOT IN ('TERMINADO', 'ERROR') AND p."FechaI" < localtimestamp - interval '1 day' $$;

-- SP_ADDPRSTMMovimientos (FRNKatios.prestamosMovimientos_add, FRNMigracion): stores the movements
-- of a MOVIMIENTOS document (one MOVIMIENTO element each, as FRNMigracion builds them) for a
-- process; a movement needs its loan (CTIVO), type, date and value.
CREATE OR REPLACE PROCEDURE "SP_ADDPRSTMMovimientos"("IdKatios" varchar, "XMovimiento" text, "IdProceso" numeric)
LANGUAGE plpgsql AS $$
DECLARE m record;
BEGIN
    FOR m IN SELECT * FROM xmltable('/MOVIMIENTOS/MOVIMIENTO' PASSING CAST($2 AS xml) COLUMNS
        ctivo text PATH '@CTIVO', tipo text PATH '@TIPO', subtipo text PATH '@SUBTIPO', referencia text PATH '@REFERENCIA',
        fecha text PATH '@FECHA', valor text PATH '@VALOR', canticipada text PATH '@CANTICIPADA', comprobante text PATH '@COMPROBANTE',
        honorarios text PATH '@HONORARIOS', fechaapl text PATH '@FECHAAPL', cuenta text PATH '@CUENTA') LOOP
        IF coalesce(m.ctivo, '') = '' OR coalesce(m.tipo, '') = '' OR coalesce(m.fecha, '') = '' THEN
            RAISE EXCEPTION 'Un movimiento no tiene prestamo, tipo o fecha';
        END IF;
        INSERT INTO "PRSTMSMovimientos" ("IdKatios", "IdProceso", "Ctivo", "Tipo", "SubTipo", "Referencia", "Fecha", "Valor",
            "CANTICIPADA", "Comprobante", "HONORARIOS", "FECHAAPL", "CUENTA")
        VALUES ($1, coalesce($3, -1)::bigint::text, m.ctivo, m.tipo, m.subtipo, m.referencia, m.fecha::date,
            coalesce(nullif(m.valor, ''), '0')::numeric, m.canticipada, m.comprobante, nullif(m.honorarios, '')::numeric, m.fechaapl, m.cuenta);
    END LOOP;
END $$;

-- SP_SECOpcionesMenu (FRNKatios.traerMenuDinamicoSECOpciones, ServGenerales getMenu): the options of
-- an application that a profile may use, nested under their parent option, below the menu's root
-- OPCION IDElemento="WE7" that the reader selects.
-- (plpgsql: SECOpciones is created further down this file, in ServGenerales' block.)
CREATE OR REPLACE FUNCTION "SEC_OpcionesMenu"("IdKatios" varchar, "IdAplicacion" varchar, "NomPerfil" varchar, "IdPadre" varchar)
RETURNS xml LANGUAGE plpgsql STABLE AS $$ BEGIN RETURN (
SELECT xmlagg(xmlelement(name "OPCION", xmlattributes(o."IdSec" AS "IDElemento", o."Descripcion" AS "Descripcion",
        o."Tipo" AS "Tipo", o."Url" AS "Url", o."Orden" AS "Orden"),
        "SEC_OpcionesMenu"($1, $2, $3, o."IdSec")) ORDER BY o."Orden", o."IdSec")
FROM "SECOpciones" o
JOIN "SECOpcionesXPerfil" x ON x."IdKatios" = o."IdKatios" AND x."IdSec" = o."IdSec" AND x."NomPerfil" = $3
WHERE o."IdKatios" = $1 AND o."Aplicacion" = $2 AND coalesce(o."IdPadre", '') = coalesce($4, '')); END $$;
CREATE OR REPLACE FUNCTION "SP_SECOpcionesMenu"("IdKatios" varchar, "IdAplicacion" varchar, "NomPerfil" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "MENU", xmlelement(name "OPCION", xmlattributes('WE7' AS "IDElemento", $2 AS "Aplicacion", $3 AS "Perfil"),
        "SEC_OpcionesMenu"($1, $2, $3, NULL)))::text $$;

-- Graphs by level (FRNKatios.cargarGraficasNiv1-3): the loans of the offices a user works in,
-- counted and summed by regional (the office's Nivel1), then by office of a regional, then by
-- state in one office, each bar a GRAFICA element, all in one xml value.
CREATE OR REPLACE FUNCTION "SP_GETClasN1"("IdKatios" varchar, "TDoc" varchar, "NDoc" varchar) RETURNS xml
LANGUAGE sql STABLE AS $$
SELECT xmlagg(xmlelement(name "GRAFICA", xmlattributes(g.id AS "Id", g.id AS "Nombre", g.n AS "Cantidad", g.v AS "Valor")) ORDER BY g.id)
FROM (SELECT o."Nivel1" AS id, count(p."IdPrestamo") AS n, coalesce(sum(p."SaldoCapital"), 0) AS v
      FROM "OficinasXUsuario" u JOIN "Oficinas" o ON o."IdKatios" = u."IdKatios" AND o."OFCodigo" = u."OFCodigo"
      LEFT JOIN "Prestamos" p ON p."IdKatios" = o."IdKatios" AND p."OFCodigo" = o."OFCodigo"
      WHERE u."IdKatios" = $1 AND u."TDoc" = $2 AND u."NDoc" = $3 AND o."Nivel1" IS NOT NULL GROUP BY o."Nivel1") g $$;
CREATE OR REPLACE FUNCTION "SP_GETClasN2"("IdKatios" varchar, "IdRegional" varchar, "TDoc" varchar, "NDoc" varchar) RETURNS xml
LANGUAGE sql STABLE AS $$
SELECT xmlagg(xmlelement(name "GRAFICA", xmlattributes(g.id AS "Id", g.nombre AS "Nombre", g.n AS "Cantidad", g.v AS "Valor")) ORDER BY g.id)
FROM (SELECT o."OFCodigo" AS id, o."OFNombre" AS nombre, count(p."IdPrestamo") AS n, coalesce(sum(p."SaldoCapital"), 0) AS v
      FROM "OficinasXUsuario" u JOIN "Oficinas" o ON o."IdKatios" = u."IdKatios" AND o."OFCodigo" = u."OFCodigo"
      LEFT JOIN "Prestamos" p ON p."IdKatios" = o."IdKatios" AND p."OFCodigo" = o."OFCodigo"
      WHERE u."IdKatios" = $1 AND o."Nivel1" = $2 AND u."TDoc" = $3 AND u."NDoc" = $4 GROUP BY o."OFCodigo", o."OFNombre") g $$;
CREATE OR REPLACE FUNCTION "SP_GETClasN3"("IdKatios" varchar, "IdOficina" varchar) RETURNS xml
LANGUAGE sql STABLE AS $$
SELECT xmlagg(xmlelement(name "GRAFICA", xmlattributes(g.id AS "Id", g.id AS "Nombre", g.n AS "Cantidad", g.v AS "Valor")) ORDER BY g.id)
FROM (SELECT coalesce(p."IdEstado", '') AS id, count(*) AS n, coalesce(sum(p."SaldoCapital"), 0) AS v
      FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."OFCodigo"::text = $2 GROUP BY p."IdEstado") g $$;

-- Funders (NFondeador). Fondeador is the loan engine's table (prestamos' claim); it is created
-- here, with the columns PrisaDex.Fondeador reads, because NFondeador needs it first. A funder is a
-- person of Personas (TDoc, NDoc) with its rate, reserve funds, accounts and templates.
CREATE TABLE IF NOT EXISTS "Fondeador" (
    "IdKatios"              varchar(20) NOT NULL,
    "TDoc"                  varchar(5)  NOT NULL,
    "NDoc"                  varchar(30) NOT NULL,
    "TipoFondeador"         varchar(20),
    "Tasa"                  numeric(18,6) DEFAULT 0,
    "Anualidad"             integer DEFAULT 0,
    "DAnualidad"            varchar(20),
    "Habiles"               boolean DEFAULT false,
    "FReserva"              numeric(18,6) DEFAULT 0,
    "FReserva2"             numeric(18,6) DEFAULT 0,
    "AplicaIva"             boolean DEFAULT false,
    "ISeguros"              boolean DEFAULT false,
    "PRetenida"             numeric(18,6) DEFAULT 0,
    "Metodologia"           varchar(30),
    "MetodologiaSpread"     varchar(30),
    "DiasExactos"           boolean DEFAULT false,
    "ValorFondeador"        numeric(18,2) DEFAULT 0,
    "CuotaTotal"            boolean DEFAULT false,
    "Cantidad"              integer DEFAULT 0,
    "ProcesoFR"             varchar(30),
    "ProcesoFRDesc"         varchar(100),
    "PlantillaE"            varchar(100),
    "PlantillaT"            varchar(100),
    "FDPlantillas"          varchar(500),
    "FDPlantillasDesc"      varchar(500),
    "FDPlantillasN1"        varchar(500),
    "IdCuentaFR"            bigint DEFAULT 0,
    "IdCuentaFR2"           bigint DEFAULT 0,
    "NombreContacto"        varchar(100),
    "CargoContacto"         varchar(100),
    "FDCuentaRecaudo"       varchar(30),
    "XMilContable"          boolean DEFAULT false,
    "IncrementaDTF"         boolean DEFAULT false,
    "FechaLimiteVTA"        timestamp,
    "tipoCtivo"             varchar(20),
    "CodCtivo"              numeric(18,0) DEFAULT 0,
    "XMLValidaciones"       text,
    "FDMetodologiaPago"     varchar(20),
    "CondicionesOperacion"  text,
    "AplicaReCompraParcial" boolean DEFAULT false,
    "XMLATRIBUTOS"          text,
    "Nombre"                varchar(200),   -- FRNKatios.prestamo_getVentas: the funder's name
    "IdLorrinix"            varchar(20),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- SP_GETFondeadores (NFondeador.Fondeadores, FondeadoreXDocumento): the company's funders, or the
-- one with that document, as FONDEADOR elements with the person's attributes.
CREATE OR REPLACE FUNCTION "SP_GETFondeadores"("IDKatios" varchar, "IDDocumento" varchar DEFAULT NULL, "TDDocumento" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "FONDEADOR", xmlattributes(f."IdKatios" AS "IdLorrinix", f."TDoc" AS "TDoc", f."NDoc" AS "NDoc",
        p."Nombres" AS "Nombres", p."Email" AS "Email", p."Celular" AS "Celular", f."TipoFondeador" AS "TipoFondeador",
        f."Tasa" AS "Tasa", f."Anualidad" AS "Anualidad", f."DAnualidad" AS "DAnualidad", f."Habiles" AS "Habiles",
        f."FReserva" AS "FReserva", f."FReserva2" AS "FReserva2", f."AplicaIva" AS "AplicaIva", f."ISeguros" AS "ISeguros",
        f."PRetenida" AS "PRetenida", f."Metodologia" AS "Metodologia", f."MetodologiaSpread" AS "MetodologiaSpread",
        f."DiasExactos" AS "DiasExactos", f."ValorFondeador" AS "ValorFondeador", f."CuotaTotal" AS "CuotaTotal",
        f."Cantidad" AS "Cantidad", f."ProcesoFR" AS "ProcesoFR", f."ProcesoFRDesc" AS "ProcesoFRDesc",
        f."PlantillaE" AS "PlantillaE", f."PlantillaT" AS "PlantillaT", f."FDPlantillas" AS "FDPlantillas",
        f."FDPlantillasDesc" AS "FDPlantillasDesc", f."FDPlantillasN1" AS "FDPlantillasN1", f."IdCuentaFR" AS "IdCuentaFR",
        f."IdCuentaFR2" AS "IdCuentaFR2", f."NombreContacto" AS "NombreContacto", f."CargoContacto" AS "CargoContacto",
        f."FDCuentaRecaudo" AS "FDCuentaRecaudo", f."XMilContable" AS "XMilContable", f."IncrementaDTF" AS "IncrementaDTF",
        to_char(coalesce(f."FechaLimiteVTA", '0001-01-01'), 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaLimiteVTA", f."tipoCtivo" AS "tipoCtivo",
        f."CodCtivo" AS "CodCtivo", f."XMLValidaciones" AS "XMLValidaciones", f."FDMetodologiaPago" AS "FDMetodologiaPago",
        f."CondicionesOperacion" AS "CondicionesOperacion", f."AplicaReCompraParcial" AS "AplicaReCompraParcial",
        f."XMLATRIBUTOS" AS "XMLATRIBUTOS"))::text
FROM "Fondeador" f LEFT JOIN "Personas" p ON p."IdKatios" = f."IdKatios" AND p."TDoc" = f."TDoc" AND p."NDoc" = f."NDoc"
WHERE f."IdKatios" = $1 AND ($2 IS NULL OR (f."NDoc" = $2 AND f."TDoc" = $3)) ORDER BY p."Nombres", f."NDoc" $$;

-- SP_GETPlantillasFondeadores (NFondeador.getPlantillasFondeador): a funder's templates, one
-- PLANTILLA element each, from its list of names and the matching list of descriptions.
CREATE OR REPLACE FUNCTION "SP_GETPlantillasFondeadores"("IDKatios" varchar, "IDDocumento" varchar, "TDDocumento" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PLANTILLA", xmlattributes(trim(n.nombre) AS "Nombre", trim(d.descripcion) AS "Descripcion", n.orden AS "Orden"))::text
FROM "Fondeador" f
CROSS JOIN LATERAL unnest(string_to_array(f."FDPlantillas", ',')) WITH ORDINALITY AS n(nombre, orden)
LEFT JOIN LATERAL unnest(string_to_array(f."FDPlantillasDesc", ',')) WITH ORDINALITY AS d(descripcion, orden) ON d.orden = n.orden
WHERE f."IdKatios" = $1 AND f."NDoc" = $2 AND f."TDoc" = $3 ORDER BY n.orden $$;

-- The templates that FRNKatios.CargarPlantilla runs a process by (ProcesosEA.IdPlantilla): how it
-- runs (TipoEjecucion: 19 the loans' amortization statements), its output file's name (parts joined
-- by "+", "@Fecha_yyyyMM" the month), its records a file, its process type and procedure.
CREATE TABLE IF NOT EXISTS "Plantilla" (
    "CodPlantilla"     varchar(30) PRIMARY KEY,
    "Descripcion"      varchar(200),
    "TipoEjecucion"    varchar(10) NOT NULL,
    "NomArchivoSalida" varchar(200),
    "MaxNoReg"         integer,
    "TipoProceso"      varchar(30),
    "StoredName"       varchar(100),
    "Destino"          varchar(100)   -- PrisaDex ProcesosEa.get_ExportarProceso: the report the export gives (IDREP)
);
-- SP_GETPlantilla (CargarPlantilla): the template of a code as <PLANTILLA CODPLANTILLA ...>.
CREATE OR REPLACE FUNCTION "SP_GETPlantilla"("Codigo" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PLANTILLA", xmlattributes(p."CodPlantilla" AS "CODPLANTILLA", p."Descripcion" AS "Descripcion",
       p."TipoEjecucion" AS "TipoEjecucion", p."NomArchivoSalida" AS "NomArchivoSalida", p."MaxNoReg" AS "MaxNoReg",
       p."TipoProceso" AS "TipoProceso", p."StoredName" AS "StoredName"))::text
FROM "Plantilla" p WHERE p."CodPlantilla" = trim($1) $$;

-- A loan's settlements (PrstmsLiquidaciones, written by FRNKatios.agregarPrstmsLiquidacion for the
-- certificates, read by SP_GetLiquidacionXDocumento and tieneFechasPosteriores): the value to settle
-- it by a due date, of a type (RETAN a refinancing), with the balances it was made of.
CREATE TABLE IF NOT EXISTS "PRSTMSLiquidaciones" (
    "Id"               bigserial PRIMARY KEY,
    "IdKatios"         varchar(20) NOT NULL,
    "IdPrestamo"       varchar(30),
    "FechaVencimiento" date,
    "Tipo"             varchar(30),
    "Valor"            numeric(18,2),
    "XMLValores"       text,
    "NDoc"             varchar(30),
    "TDoc"             varchar(30),
    "Ctivo"            varchar(30),
    "ValorCuota"       numeric(18,2),
    "FechaGeneracion"  timestamp DEFAULT now()
);
-- SP_Add_PRSTMSLiquidaciones (addPrstmLiquidacion): stores one settlement.
CREATE OR REPLACE PROCEDURE "SP_Add_PRSTMSLiquidaciones"("IDKATIOS" varchar, "IDPRESTAMO" varchar, "FECHAVENCIMIENTO" date, "TIPO" varchar,
    "VALOR" numeric, "XMLVALORES" text, "NDOC" varchar, "TDOC" varchar, "CTIVO" varchar, "VALORCUOTA" numeric) LANGUAGE sql AS $$
INSERT INTO "PRSTMSLiquidaciones" ("IdKatios", "IdPrestamo", "FechaVencimiento", "Tipo", "Valor", "XMLValores", "NDoc", "TDoc", "Ctivo", "ValorCuota")
VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10) $$;

-- ----- demo rows of DEMO (cash desk and accounts) -----
INSERT INTO "Plantilla" ("CodPlantilla", "Descripcion", "TipoEjecucion", "NomArchivoSalida") VALUES
    ('AMORTIZACIONES', 'Tablas de amortizacion de los prestamos', '19', 'Amortizaciones+@Fecha_yyyyMM'),
    ('EXTRACTOS', 'Extractos de los prestamos', '10', 'Extractos+@Fecha_yyyyMM')
ON CONFLICT DO NOTHING;
-- LIBRANZA's amortization table and statement are exported with the company's stylesheets
-- Docs/DEMO/00025.xsl and 00012.xsl (FRNKatios.generarPDFs reads the folder from the DOC
-- FORMA="EXPORTAR" of each).
UPDATE "ProductosxFondo" SET "Documentos" = replace("Documentos", '</RESPUESTA>', '<DOC FORMA="EXPORTAR" Nombre="Amortizacion" Tipo="DEMO" DESCRIPCION="Tabla de amortizacion"/>'
    || '<DOC FORMA="EXPORTAR" Nombre="Extracto" Tipo="DEMO" DESCRIPCION="Extracto"/></RESPUESTA>')
WHERE "IdKatios" = 'DEMO' AND "Nombre" = 'LIBRANZA' AND "Documentos" NOT LIKE '%Nombre="Amortizacion"%';
INSERT INTO "Errores" ("CodError", "Descripcion") VALUES
    ('0', 'Transaccion exitosa'),
    ('00000', 'Transaccion exitosa'),
    ('1', 'Error inesperado'),
    ('9999', 'La transaccion ya fue reversada'),
    ('10000', 'La suma de las categorias no coincide con el total'),
    ('10001', 'Error registrando la transaccion'),
    ('10002', 'No hay conexion con la base de datos'),
    ('10003', 'Error actualizando la base de datos'),
    ('10004', 'Error actualizando el saldo de la cuenta'),
    ('10005', 'Debe cambiar la clave'),
    ('10007', 'El usuario esta vacio'),
    ('10008', 'Error inesperado en el proceso'),
    ('10009', 'Error consultando la cuenta creada'),
    ('10010', 'No existe un prestamo para la cuenta'),
    ('10012', 'La obligacion no esta en estado CREADO'),
    ('10020', 'No existe la cuenta de linea'),
    ('10021', 'Error consultando la informacion'),
    ('888888', 'Error al reversar')
ON CONFLICT DO NOTHING;

INSERT INTO "Cuentas" ("IdKatios", "IdCuenta", "Categoria", "Nombre", "Saldo", "Numero", "FechaInicial", "SaldoInicial", "Moneda", "Tipo", "UltTasa", "CtaContable", "Estado") VALUES
    ('DEMO', 1001, '1105', 'Caja General',           0, '',           '2024-01-01', 0, 'COPESO', 'CAJA',     1, '110505', 'Abierta'),
    ('DEMO', 1002, '1110', 'Banco Demo Ahorros',     0, '0012345678', '2024-01-01', 0, 'COPESO', 'AHORROS',  1, '111005', 'Abierta'),
    ('DEMO', 1003, '4295', 'Ingresos Varios',        0, '',           '2024-01-01', 0, 'COPESO', 'INGRESO',  1, '429595', 'Abierta'),
    ('DEMO', 1004, '5195', 'Gastos Diversos',        0, '',           '2024-01-01', 0, 'COPESO', 'GASTO',    1, '519595', 'Abierta'),
    ('DEMO', 1005, '2205', 'Proveedores',            0, '',           '2024-01-01', 0, 'COPESO', 'PASIVO',   1, '220505', 'Abierta'),
    ('DEMO', 1006, '3105', 'Capital',                0, '',           '2024-01-01', 0, 'COPESO', 'PATRIMONIO', 1, '310505', 'Abierta')
ON CONFLICT DO NOTHING;
-- The cash desk sends its notices (0031) through contactosolutions only for the companies that
-- Caja.AdministrativoProyVentasMGR names: ORG, a company of this database, with its cash account.
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('ORG', 'ORG', '900000006', 'sistema')
ON CONFLICT DO NOTHING;
INSERT INTO "Cuentas" ("IdKatios", "IdCuenta", "Categoria", "Nombre", "Saldo", "Numero", "FechaInicial", "SaldoInicial", "Moneda", "Tipo", "UltTasa", "CtaContable", "Estado") VALUES
    ('ORG', 1001, '1105', 'Caja General', 0, '', '2024-01-01', 0, 'COPESO', 'CAJA', 1, '110505', 'Abierta')
ON CONFLICT DO NOTHING;
-- The accounts LIBRANZA's payments post on (ProductosxFondo.Trxs, PAGO): the interest earned and
-- the customers' balances in favour.
INSERT INTO "Cuentas" ("IdKatios", "IdCuenta", "Categoria", "Nombre", "Saldo", "Numero", "FechaInicial", "SaldoInicial", "Moneda", "Tipo", "UltTasa", "CtaContable", "Estado") VALUES
    ('DEMO', 1101, '4150', 'Intereses de cartera',       0, '', '2024-01-01', 0, 'COPESO', 'INGRESO', 1, '415005', 'Abierta'),
    ('DEMO', 1102, '2810', 'Saldos a favor de clientes', 0, '', '2024-01-01', 0, 'COPESO', 'PASIVO',  1, '281005', 'Abierta')
ON CONFLICT DO NOTHING;

INSERT INTO "CuentasLinea" ("IdKatios", "Numero", "Tipo", "Nombre", "Banco", "FechaActual", "FechaPago", "Disponible", "Canje", "Total", "Moneda", "IdPlantilla") VALUES
    ('DEMO', '0012345678', 'AHORROS', 'Banco Demo Ahorros', 'Banco Demo', '2024-01-01', '2024-01-01', 0, 0, 0, 'COPESO', 'EXT,MOV')
ON CONFLICT DO NOTHING;

INSERT INTO "PUC1" ("Nombre", "Nivel", "Pre", "Clase", "Grupo", "Cuenta", "SubCuenta", "Descripcion") VALUES
    ('PERSONAL', 1, NULL, '1', '', '',   '', 'Activo'),
    ('PERSONAL', 2, 1,    '1', '', '05', '', 'Caja'),
    ('PERSONAL', 2, 1,    '1', '', '10', '', 'Bancos'),
    ('PERSONAL', 1, NULL, '2', '', '',   '', 'Pasivo'),
    ('PERSONAL', 2, 1,    '2', '', '05', '', 'Proveedores'),
    ('PERSONAL', 1, NULL, '4', '', '',   '', 'Ingresos'),
    ('PERSONAL', 2, 1,    '4', '', '95', '', 'Ingresos varios'),
    ('PERSONAL', 1, NULL, '5', '', '',   '', 'Gastos'),
    ('PERSONAL', 2, 1,    '5', '', '95', '', 'Gastos diversos')
ON CONFLICT DO NOTHING;

INSERT INTO "DiasFestivos" ("Ano", "Mes", "Dia", "Descripcion") VALUES
    ('2026', '01', '01', 'Ano nuevo'), ('2026', '01', '12', 'Reyes magos'), ('2026', '03', '23', 'San Jose'),
    ('2026', '04', '02', 'Jueves santo'), ('2026', '04', '03', 'Viernes santo'), ('2026', '05', '01', 'Dia del trabajo'),
    ('2026', '07', '20', 'Independencia'), ('2026', '08', '07', 'Batalla de Boyaca'), ('2026', '12', '08', 'Inmaculada concepcion'),
    ('2026', '12', '25', 'Navidad'), ('2027', '01', '01', 'Ano nuevo'), ('2027', '12', '25', 'Navidad')
ON CONFLICT DO NOTHING;

-- Two associates of group 1 (partners), persons of the demo company.
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Celular", "Email", "TipoPersona", "NOMBRECORTO") VALUES
    ('DEMO', 'CC', '79000001', 'Carlos Perez', 'Perez', '3001110001', 'carlos.perez@demo.example', 'NATURAL', 'Carlos'),
    ('DEMO', 'CC', '52000002', 'Marta Gomez', 'Gomez', '3001110002', 'marta.gomez@demo.example', 'NATURAL', 'Marta')
ON CONFLICT DO NOTHING;
INSERT INTO "PNGeneral" ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos", "PERNombre1", "PERApellido1", "PERFechaNacimiento", "PERSexo") VALUES
    ('DEMO', 'CC', '79000001', 'Carlos', 'Perez', 'Carlos', 'Perez', '1980-05-10', 'M'),
    ('DEMO', 'CC', '52000002', 'Marta', 'Gomez', 'Marta', 'Gomez', '1985-09-21', 'F')
ON CONFLICT DO NOTHING;
INSERT INTO "Asociados" ("IdKatios", "TipoAsociado", "TDoc", "NDoc", "DS1", "DN1") VALUES
    ('DEMO', '1', 'CC', '79000001', 'Bogota', 2500000),
    ('DEMO', '1', 'CC', '52000002', 'Medellin', 1800000)
ON CONFLICT DO NOTHING;
INSERT INTO "PlantillasxAsociado" ("IdKatios", "TipoAsociado", "Campo", "Descripcion") VALUES
    ('DEMO', '1', 'DN1', 'Aporte mensual'), ('DEMO', '1', 'DS1', 'Ciudad')
ON CONFLICT DO NOTHING;
INSERT INTO "StatusServicios" ("IDServicio", "Descripcion", "HilosActivos", "FechaAct", "Error") VALUES
    ('NOTIFICACIONES', 'Envio de correos y mensajes', 0, now(), ''),
    ('CTIVO_DIARIO', 'Control de consecutivos del diario', 0, now(), ''),
    ('EXPORTACION', 'Exportacion e importacion de archivos', 0, now(), '')
ON CONFLICT DO NOTHING;
-- Two funders of the demo company.
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Email", "TipoPersona") VALUES
    ('DEMO', 'NIT', '900100200', 'Fondo Inversor Andino', 'fondos@andino.example', 'JURIDICA'),
    ('DEMO', 'NIT', '900300400', 'Banco Aliado Demo', 'cartera@aliado.example', 'JURIDICA')
ON CONFLICT DO NOTHING;
INSERT INTO "Fondeador" ("IdKatios", "TDoc", "NDoc", "TipoFondeador", "Tasa", "Anualidad", "Habiles", "FReserva", "Metodologia",
    "DiasExactos", "IdCuentaFR", "FDPlantillas", "FDPlantillasDesc", "FDMetodologiaPago") VALUES
    ('DEMO', 'NIT', '900100200', 'EXTERNO', 1.45, 12, true, 5, 'TIR', true, 1002, 'CARTAVENTA,CERTIFICADO', 'Carta de venta,Certificado de cartera', '1'),
    ('DEMO', 'NIT', '900300400', 'EXTERNO', 1.30, 12, false, 3, 'TASA', false, 1002, 'CARTAVENTA', 'Carta de venta', '2')
ON CONFLICT DO NOTHING;
-- The offices of two regionals where the demo user (CC 1000) works, and loans placed in them.
INSERT INTO "Oficinas" ("IdKatios", "OFCodigo", "OFNombre", "OFEstado", "Nivel1") VALUES
    ('DEMO', 11, 'Oficina Centro', '1', 'R1'), ('DEMO', 12, 'Oficina Sur', '1', 'R1'), ('DEMO', 13, 'Oficina Costa', '1', 'R2')
ON CONFLICT DO NOTHING;
INSERT INTO "OficinasXUsuario" ("IdKatios", "TDoc", "NDoc", "OFCodigo") VALUES
    ('DEMO', 'CC', '1000', 11), ('DEMO', 'CC', '1000', 12), ('DEMO', 'CC', '1000', 13)
ON CONFLICT DO NOTHING;
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "CapitalInicial", "SaldoCapital", "IdEstado", "OFCodigo", "Producto") VALUES
    ('DEMO', 990001, 'CC', '79000001', 'Libranza Carlos Perez', 5000000, 4200000, 'VIGENTE', 11, 'LIBRANZA'),
    ('DEMO', 990002, 'CC', '52000002', 'Libranza Marta Gomez', 3000000, 2500000, 'VIGENTE', 11, 'LIBRANZA'),
    ('DEMO', 990003, 'CC', '79000001', 'Microcredito Carlos Perez', 1000000, 0, 'TERMINADO', 12, 'MICROCREDITO'),
    ('DEMO', 990004, 'CC', '52000002', 'Microcredito Marta Gomez', 2000000, 1800000, 'VIGENTE', 13, 'MICROCREDITO')
ON CONFLICT DO NOTHING;
-- A fixed-instalment loan paid at the cash desk (Caja.CRIngresoPagoCuota): its header as the Prestamo
-- class keeps it (1,200,000 at 2% in 12 instalments of 113,471.58) and its account, which the
-- payments credit with their capital.
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "IdTipoPrestamo", "Producto", "FechaCreacion", "FechaInicial",
    "FechaInicio", "CapitalInicial", "SaldoCapital", "Interes", "InteresMora", "Plazo", "Cuotas", "IdEstado", "ValorCuota", "NumeroCuota",
    "CapitalActual", "ValorInteresCuota", "ValorCapitalCuota", "ClaIntereses") VALUES
    ('DEMO', 990201, 'CC', '52000009', 'Cuota fija Ana Ruiz', 'PFIJA', 'LIBRANZA', '2026-12-15', '2026-12-15', '2026-12-15', 1200000, 1200000,
     2, 2.5, 12, 12, 'ACTIVO', 113471.58, 1, 1200000, 24000, 89471.58, 1101)
ON CONFLICT DO NOTHING;
INSERT INTO "Cuentas" ("IdKatios", "IdCuenta", "Categoria", "Nombre", "Saldo", "Numero", "FechaInicial", "SaldoInicial", "Moneda", "Tipo", "UltTasa", "CtaContable", "Estado") VALUES
    ('DEMO', 990201, '1405', 'Cuota fija Ana Ruiz', 1200000, '', '2026-12-15', 1200000, 'COPESO', 'PFIJA', 1, '140505', 'Abierta')
ON CONFLICT DO NOTHING;

-- ===================================================================================================
-- Origination (Motor2 over RenveRex), its procedures: a process's definition, the application's
-- updates by the engine's batch runner, the persons of an application.
-- ===================================================================================================
-- SP_GETDEFProceso (empresa_defProcesos): the process instance (TProcesos) of IdProceso and ctivo
-- with its history, as <pro ...><dpr Estado SubEstado .../></pro>.
CREATE OR REPLACE FUNCTION "SP_GETDEFProceso"("IdKatios" varchar, "ctivo" varchar, "IdProceso" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "pro", xmlattributes(p."IDProceso" AS "IDProceso", p."Ctivo" AS "Ctivo", p."Estado" AS "Estado",
           p."SubEstado" AS "SubEstado", p."EstadoGeneral" AS "EstadoGeneral", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc"),
       (SELECT xmlagg(xmlelement(name "dpr", xmlattributes(d."Estado" AS "Estado", d."SubEstado" AS "SubEstado",
                   d."EstadoPre" AS "EstadoPre", d."SubEstadoPre" AS "SubEstadoPre", d."FechaHoraIni" AS "FechaHoraIni",
                   d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", d."IDDiario" AS "IDDiario")) ORDER BY d."Id")
          FROM "TDetalleProcesos" d WHERE d."IDKatios" = p."IDKatios" AND d."IDProceso" = p."IDProceso" AND d."CTivo" = p."Ctivo"))::text
FROM "TProcesos" p WHERE p."IDKatios" = $1 AND p."Ctivo" = trim($2) AND p."IDProceso" = $3 $$;

-- SP_UPDSolicitudPropia (Movimiento.actualizarDatosSolicitudPropia, transaction ADSL): the
-- application's conditions; a value not sent keeps the stored one.
CREATE OR REPLACE PROCEDURE "SP_UPDSolicitudPropia"("IdLorrinix" varchar, "IdSolicitud" varchar, "Fecha" date DEFAULT NULL,
    "Dias" float8 DEFAULT NULL, "Valor" float8 DEFAULT NULL, "Plazo" integer DEFAULT NULL, "ValorCuota" float8 DEFAULT NULL,
    "ValorAdmin" float8 DEFAULT NULL, "Interes" float8 DEFAULT NULL, "Producto" varchar DEFAULT NULL, "ValorSeguro" float8 DEFAULT NULL,
    "SEGFactor" float8 DEFAULT NULL, "Solidarios" varchar DEFAULT NULL, "Descripcion" varchar DEFAULT NULL, "KAsociada" varchar DEFAULT NULL,
    "Comercial" varchar DEFAULT NULL, "PValorAdmin" float8 DEFAULT NULL, "TipoDesembolso" varchar DEFAULT NULL,
    "CuentaDesembolso" varchar DEFAULT NULL, "NDocTitular" varchar DEFAULT NULL, "TDocTitular" varchar DEFAULT NULL,
    "PGCodigo" bigint DEFAULT NULL, "OFCodigo" bigint DEFAULT NULL, "parteSolicitud" varchar DEFAULT NULL, "Cargos" text DEFAULT NULL,
    "ValorCuotaTotal" float8 DEFAULT NULL, "Segmento" integer DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE "SolicitudesxFondo" SET "Fecha" = coalesce($3, "Fecha"), "Dias" = coalesce($4, "Dias"), "Valor" = coalesce($5, "Valor"),
        "Plazo" = coalesce($6, "Plazo"), "ValorCuota" = coalesce($7, "ValorCuota"), "ValorAdmin" = coalesce($8, "ValorAdmin"),
        "Interes" = coalesce($9, "Interes"), "Producto" = coalesce($10, "Producto"), "ValorSeguro" = coalesce($11, "ValorSeguro"),
        "SEGFactor" = coalesce($12, "SEGFactor"), "Solidarios" = coalesce($13, "Solidarios"), "Descripcion" = coalesce($14, "Descripcion"),
        "KAsociada" = coalesce($15, "KAsociada"), "Comercial" = coalesce($16, "Comercial"), "PValorAdmin" = coalesce($17, "PValorAdmin"),
        "TipoDesembolso" = coalesce($18, "TipoDesembolso"), "CuentaDesembolso" = coalesce($19, "CuentaDesembolso"), "NDoc" = coalesce(nullif($20, ''), "NDoc"),
        "TDoc" = coalesce(nullif($21, ''), "TDoc"), "PGCodigo" = coalesce($22, "PGCodigo"), "OFCodigo" = coalesce($23, "OFCodigo"),
        "ParteSolicitud" = coalesce($24, "ParteSolicitud"), "Cargos" = coalesce($25, "Cargos"),
        "ValorCuotaTotal" = coalesce($26, "ValorCuotaTotal"), "Segmento" = coalesce($27, "Segmento")
    WHERE "IdKatios" = $1 AND trim("IdSolicitud") = trim($2);
    IF NOT FOUND THEN RAISE EXCEPTION 'No existe la solicitud %', $2; END IF;
END $$;

-- SP_UPDDatosXEstadoSP (Movimiento.actualizarDatosXEstadoSP, transaction AESL): the application's
-- telephone verification and causes, as the documents the engine sends; one not sent is kept.
CREATE OR REPLACE PROCEDURE "SP_UPDDatosXEstadoSP"("IdKatios" varchar, "IdSolicitud" varchar, "VerificacionT" varchar DEFAULT NULL, "Causal" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE "SolicitudesxFondo" SET "VerificacionT" = coalesce($3, "VerificacionT"), "Causales" = coalesce($4, "Causales")
    WHERE "IdKatios" = $1 AND trim("IdSolicitud") = trim($2);
    IF NOT FOUND THEN RAISE EXCEPTION 'No existe la solicitud %', $2; END IF;
END $$;

-- SP_AUCausales (Movimiento.actualizarDatosXEstadoSP): one cause of a process instance (CausalesXProceso),
-- written or rewritten with its observation, state and detail.
CREATE OR REPLACE PROCEDURE "SP_AUCausales"("IdKatios" varchar, "IDProceso" varchar, "CNo" varchar, "Ctivo" varchar,
    "CPObservacion" varchar DEFAULT '', "CPEstado" varchar DEFAULT NULL, "CPNivelEstado" varchar DEFAULT NULL,
    "TDocCreo" varchar DEFAULT NULL, "NDocCreo" varchar DEFAULT NULL, "CPDetalle" varchar DEFAULT NULL, "Actividad" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    INSERT INTO "CausalesXProceso" ("IdKatios", "CNo", "Ctivo", "CPObservacion", "CPDetalle", "CPEstado", "CPNivelEstado", "TDoc", "NDoc", "IdProceso")
    VALUES ($1, $3::integer, trim($4), $5, $10, $6, nullif($7, '')::integer, $8, $9, $2)
    ON CONFLICT ("IdKatios", "CNo", "Ctivo") DO UPDATE SET "CPObservacion" = excluded."CPObservacion", "CPDetalle" = excluded."CPDetalle",
        "CPEstado" = excluded."CPEstado", "CPNivelEstado" = excluded."CPNivelEstado", "FechaA" = now();
END $$;

-- SP_GetPersonasXSol (NPersona.empresa_get_PersonaxSol, read by getXmlSolicitud): the persons of
-- an application, its holder and the co-signers of its Solidarios (Row TipoDoc/Documento), as
-- PER (TDoc, NDoc, Tipo, CALIFICACION) with PERT: the natural person's PNGeneral and the work
-- contracts (PContratos). Written by motor2 for the origination engine; the personas claim stands.
CREATE OR REPLACE FUNCTION "SP_GetPersonasXSol"("SOL" varchar, "IDKatios" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
WITH s AS (SELECT * FROM "SolicitudesxFondo" WHERE "IdKatios" = $2 AND trim("IdSolicitud") = trim($1)),
per AS (SELECT s."TDoc", s."NDoc", 'Titular' AS "Tipo", 0 AS "Orden" FROM s
        UNION ALL
        SELECT (xpath('/Row/TipoDoc/text()', r))[1]::text, (xpath('/Row/Documento/text()', r))[1]::text,
               coalesce((xpath('/Row/Tipo/text()', r))[1]::text, 'Codeudor'), 1
        FROM s, unnest(xpath('/SOLIDARIOS/Row', xmlparse(content coalesce(nullif(s."Solidarios", ''), '<SOLIDARIOS/>')))) r),
per1 AS (SELECT DISTINCT ON ("TDoc", "NDoc") * FROM per ORDER BY "TDoc", "NDoc", "Orden")
SELECT xmlelement(name "PER", xmlattributes(x."TDoc" AS "TDoc", x."NDoc" AS "NDoc", x."Tipo" AS "Tipo",
           p."TipoPersona" AS "TipoPersona", coalesce(p."Calificacion", '') AS "CALIFICACION"),
       xmlelement(name "PERT",
           (SELECT xmlelement(name "PNGeneral", xmlattributes(g."PERNombres" AS "PERNombres", g."PERApellidos" AS "PERApellidos",
                       to_char(g."PERFechaNacimiento", 'YYYY-MM-DD') AS "PERFechaNacimiento", g."PERSexo" AS "PERSexo",
                       g."PEREstadoCivil" AS "PEREstadoCivil"))
              FROM "PNGeneral" g WHERE g."IdKatios" = $2 AND g."TDoc" = x."TDoc" AND g."NDoc" = x."NDoc"),
           (SELECT xmlagg(xmlelement(name "PContratos", xmlattributes(c."PCTDocEmpresa" AS "PCTDocEmpresa", c."PCNDocEmpresa" AS "PCNDocEmpresa",
                       c."PCTipoContrato" AS "PCTipoContrato", c."PCEscalafonNivel1" AS "PCEscalafonNivel1",
                       c."PCEscalafonNivel2" AS "PCEscalafonNivel2", to_char(c."PCFechaIngreso", 'YYYY-MM-DD') AS "PCFechaIngreso",
                       to_char(c."PCFechaSalida", 'YYYY-MM-DD') AS "PCFechaSalida", c."PCTotalIngresos" AS "PCTotalIngresos")))
              FROM "PContratos" c WHERE c."IdKatios" = $2 AND c."TDoc" = x."TDoc" AND c."NDoc" = x."NDoc")))::text
FROM per1 x LEFT JOIN "Personas" p ON p."IdKatios" = $2 AND p."TDoc" = x."TDoc" AND p."NDoc" = x."NDoc"
ORDER BY x."Orden" $$;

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
    "PERProcesosExp" varchar(50),   -- RNReporteBI.getReportesByFiltroKatios: the profile of the reports the user runs
    "PERDocumentos" varchar(50),    -- the same, where PERProcesosExp is empty
    "StatusIO"      varchar(10),    -- IO_ACUTALIZARSTATUSUSU: IN or OUT, the user's last entry or exit
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- Perfiles: the company's profiles (WE8Generales Perfil, RenveRex Personas.Lista).
CREATE TABLE IF NOT EXISTS "Perfiles" (
    "IdKatios"      varchar(20) NOT NULL,
    "NomPerfil"     varchar(50) NOT NULL,
    "Nivel"         integer     DEFAULT 1,
    "PaginaHome"    varchar(200),
    "TipoPerfil"    varchar(20),
    "IdLorrinix"    varchar(20),
    "NivelAutorizacion1" varchar(20),  -- Perfil.UpdPerfil and Lista: the profile's two approval levels
    "NivelAutorizacion2" varchar(20),
    PRIMARY KEY ("IdKatios", "NomPerfil")
);

-- SECProcesosExpXPerfil: the reports (IdExportar) of a process that each profile runs (RenveRex
-- Perfil, PrisaDex ProcesosEa.get_ExportarProceso, ServGenerales RNReporteBI).
CREATE TABLE IF NOT EXISTS "SECProcesosExpXPerfil" (
    "IdKatios"        varchar(20)  NOT NULL,
    "NomPerfil"       varchar(50)  NOT NULL,
    "IdProceso"       varchar(20)  NOT NULL DEFAULT 'BI',
    "IdExportar"      bigint       NOT NULL,
    "IdLorrinix"      varchar(20),  -- RenveRex Perfil and PrisaDex ProcesosEa name the company so
    PRIMARY KEY ("IdKatios", "NomPerfil", "IdProceso", "IdExportar")
);

-- ExportarProceso: the reports a process exports (PrisaDex ProcesosEa.get_ExportarProceso, FRNKatios
-- get_ExportarProceso): each by its id, with its template (Plantilla) and its attributes; the
-- profiles that run it are SECProcesosExpXPerfil (IdExportar).
CREATE TABLE IF NOT EXISTS "ExportarProceso" (
    "IdKatios"        varchar(20)  NOT NULL,
    "ID"              bigserial,
    "IdProceso"       varchar(50)  NOT NULL,
    "NombreReporte"   varchar(200),
    "CodPlantilla"    varchar(30),
    "xmlAtributos"    text,
    "IdLorrinix"      varchar(20),
    PRIMARY KEY ("IdKatios", "ID")
);

-- TBLParametros: the parameter lists of each company by group (WE8Generales TblParametros,
-- RenveRex FRNKatios); the rows of the company TECFINANZAS are the application's own.
CREATE TABLE IF NOT EXISTS "TBLParametros" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Grupo"         varchar(20)  NOT NULL,
    "Nivel"         varchar(20)  NOT NULL,
    "Descripcion"   varchar(200),
    "Valor"         varchar(500),
    "IdLorrinix"    varchar(20),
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
    -- Perfil.ActSecxPerfil: an option of IdElemento WCTIPO whose categories, joined, are a menu
    -- button's IdSec gives the profile that button's control too (SecKatios' item named by its Llave).
    "IdElemento"    varchar(50),
    "Llave"         varchar(50),
    "Categoria1" varchar(20) DEFAULT '', "Categoria2" varchar(20) DEFAULT '', "Categoria3" varchar(20) DEFAULT '',
    "Categoria4" varchar(20) DEFAULT '', "Categoria5" varchar(20) DEFAULT '',
    PRIMARY KEY ("IdKatios", "IdSec")
);
CREATE TABLE IF NOT EXISTS "SECOpcionesXPerfil" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NomPerfil"     varchar(50)  NOT NULL,
    "IdSec"         varchar(20)  NOT NULL,
    "Tipo"          varchar(20),
    "Seleccion"     varchar(10),
    "JAutorizacion" text,
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IdKatios", "NomPerfil", "IdSec")
);

-- FRNKatios.obtenerSECOpcionesPag (ServGenerales CapturasXPerfil): the options under a form (IdForma
-- its parent) of the application that the profile has: its captures (Tipo CAPTURA, SP_SECCapturas),
-- its financial data (FINANCIERO, SP_SECFinancierosPag) or the others (SP_SECOpcionesMenuPag).
CREATE OR REPLACE FUNCTION "SP_SECOpcionesMenuPag"("IdKatios" varchar, "IdAplicacion" varchar, "IdForma" varchar, "NomPerfil" varchar,
    "Tipo" varchar DEFAULT NULL) RETURNS SETOF xml
LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "OPCION", xmlattributes(o."IdSec" AS "IdSec", o."Descripcion" AS "Descripcion", o."Tipo" AS "Tipo", o."Url" AS "Url",
        x."Seleccion" AS "Seleccion", x."JAutorizacion" AS "Autorizacion"))
FROM "SECOpciones" o JOIN "SECOpcionesXPerfil" x ON x."IdKatios" = o."IdKatios" AND x."IdSec" = o."IdSec" AND x."NomPerfil" = $4
WHERE o."IdKatios" = $1 AND o."Aplicacion" = $2 AND o."IdPadre" = $3
  AND CASE WHEN $5 IS NULL THEN o."Tipo" NOT IN ('CAPTURA', 'FINANCIERO') ELSE o."Tipo" = $5 END
ORDER BY o."Orden", o."IdSec" $$;
CREATE OR REPLACE FUNCTION "SP_SECCapturas"("IdKatios" varchar, "IdAplicacion" varchar, "IdForma" varchar, "NomPerfil" varchar) RETURNS SETOF xml
LANGUAGE sql STABLE AS $$ SELECT * FROM "SP_SECOpcionesMenuPag"($1, $2, $3, $4, 'CAPTURA') $$;
CREATE OR REPLACE FUNCTION "SP_SECFinancierosPag"("IdKatios" varchar, "IdAplicacion" varchar, "IdForma" varchar, "NomPerfil" varchar) RETURNS SETOF xml
LANGUAGE sql STABLE AS $$ SELECT * FROM "SP_SECOpcionesMenuPag"($1, $2, $3, $4, 'FINANCIERO') $$;

-- SP_SECOpcionesMenuGeneral (FRNKatios.traerMenuDinamicoSECOpcionesGeneral, ServGenerales getMenu): the
-- application's general options, those of its own company TECFINANZAS that the profile's name has
-- there, below the root OPCION IDElemento="WE7" as SP_SECOpcionesMenu gives the company's.
CREATE OR REPLACE FUNCTION "SP_SECOpcionesMenuGeneral"("IdKatios" varchar, "IdAplicacion" varchar, "NomPerfil" varchar) RETURNS SETOF text
LANGUAGE sql STABLE AS $$ SELECT * FROM "SP_SECOpcionesMenu"('TECFINANZAS', $2, $3) $$;

-- ClaEmpresas: the company's classification tree of offices (regions, zones, areas: Nivel1, Nivel2,
-- Nivel3, "0" for a level not used); FRNKatios.get_ListaOficinas names each office's levels.
CREATE TABLE IF NOT EXISTS "ClaEmpresas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Nivel1"        varchar(30)  NOT NULL,
    "Nivel2"        varchar(30)  NOT NULL DEFAULT '0',
    "Nivel3"        varchar(30)  NOT NULL DEFAULT '0',
    "Descripcion"   varchar(200),
    PRIMARY KEY ("IdKatios", "Nivel1", "Nivel2", "Nivel3")
);

-- KatiosAsociados: the companies linked to a company (Origen) for moving work to them (Destino),
-- with the counter kind they use (FRNKatios.empresasClaEmpresa, RNGral.getLorrinixAsociada).
CREATE TABLE IF NOT EXISTS "KatiosAsociados" (
    "Origen"        varchar(20)  NOT NULL,
    "Destino"       varchar(20)  NOT NULL,
    "CodCtivo"      varchar(20)  DEFAULT '0',
    "TrxsPPal"      text,           -- RNSGeneral.GetTrxsPPalFromLorrinixAsociados: the transactions of the company's flows by name
    PRIMARY KEY ("Origen", "Destino")
);
-- LorrinixAsociados: the same table under its other name, as ServGenerales reads it.
CREATE OR REPLACE VIEW "LorrinixAsociados" AS SELECT * FROM "KatiosAsociados";

-- DetalleAsociados: a person's role as an associate of the company (TipoAsociado 0001 concession,
-- 0002 sales agent, ...) with its values, DN2 the commission (FRNKatios.adicionarAsociado,
-- cargarComision*, which the loan engine reads; Personas' SP_AUDetalleAsociados).
CREATE TABLE IF NOT EXISTS "DetalleAsociados" (
    "IdKatios"      varchar(20)  NOT NULL,
    "TDoc"          varchar(5)   NOT NULL,
    "NDoc"          varchar(30)  NOT NULL,
    "TipoAsociado"  varchar(10)  NOT NULL,
    "DN1" numeric(18,4) DEFAULT 0, "DN2" numeric(18,4) DEFAULT 0, "DN3" numeric(18,4) DEFAULT 0, "DN4" numeric(18,4) DEFAULT 0, "DN5" numeric(18,4) DEFAULT 0,
    "DS1" varchar(200), "DS2" varchar(200), "DS3" varchar(200), "DS4" varchar(200), "DS5" varchar(200),
    "Estado"        integer      DEFAULT 1,
    "Adicionales"   text,
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "TipoAsociado")
);

-- ProcesosXPerfil: the state changes of a process that a profile may make (RNGral.CRUD_ProcesosxPerfil),
-- with their rules and action; the process boards of a profile show those (SP_GETProcesosEmpresaV2Tbl).
CREATE TABLE IF NOT EXISTS "ProcesosXPerfil" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NomPerfil"     varchar(50)  NOT NULL,
    "IdProceso"     varchar(50)  NOT NULL,
    "EstOrigen"     varchar(50)  NOT NULL DEFAULT '',
    "SubEstOrigen"  varchar(50)  NOT NULL DEFAULT '',
    "EstDestino"    varchar(50)  NOT NULL,
    "SubEstDestino" varchar(50)  NOT NULL,
    "XMLReglas"     text,
    "Accion"        varchar(50),
    PRIMARY KEY ("IdKatios", "NomPerfil", "IdProceso", "EstOrigen", "SubEstOrigen", "EstDestino", "SubEstDestino")
);
-- SECProcesosXPerfil: the same rows under the name and column names that RenveRex and WE8Generales'
-- Perfil (ActSecxPerfil, the profile's PROCS) and FRNKatios' user processes use.
CREATE OR REPLACE VIEW "SECProcesosXPerfil" AS SELECT "IdKatios", "IdKatios" AS "IdLorrinix", "NomPerfil", "IdProceso", "EstOrigen",
    "SubEstOrigen" AS "SubEstadoOri", "EstDestino", "SubEstDestino" AS "SubEstadoDes", "XMLReglas", "Accion" FROM "ProcesosXPerfil";

-- SecLorrinix: the application's secured items, one IdSec for each control of a form, the same for
-- every company (Perfil.getPerfil lists them all with a profile's settings). SecxPerfil: the settings
-- of a profile's items, and the SEC*XPerfil tables after it its other permissions: all rebuilt from
-- the profile's document by Perfil.ActSecxPerfil (RenveRex and WE8Generales).
CREATE TABLE IF NOT EXISTS "SecLorrinix" (
    "IdSec"       varchar(20)  PRIMARY KEY,
    "Aplicacion"  varchar(50)  NOT NULL,
    "Forma"       varchar(50)  NOT NULL,
    "Control"     varchar(50)  NOT NULL,
    "IdElemento"  varchar(50),
    "Descripcion" varchar(200)
);
-- SecKatios: the same table under its other name, as ActSecxPerfil reads it.
CREATE OR REPLACE VIEW "SecKatios" AS SELECT * FROM "SecLorrinix";
CREATE TABLE IF NOT EXISTS "SecxPerfil" (
    "IdKatios"    varchar(20)  NOT NULL,
    "NomPerfil"   varchar(50)  NOT NULL,
    "IdSec"       varchar(20)  NOT NULL,
    "Seleccion"   integer      DEFAULT 0,
    "Autoriza1"   integer      DEFAULT 0,
    "Autoriza2"   integer      DEFAULT 0,
    "Valor"       numeric(18,2) DEFAULT 0,
    "IdLorrinix"  varchar(20),
    PRIMARY KEY ("IdKatios", "NomPerfil", "IdSec")
);
CREATE TABLE IF NOT EXISTS "SECFinancierosXPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "IdSec" varchar(20) NOT NULL, "Tipo" varchar(20), "Seleccion" integer,
    "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECCauPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "XPath" varchar(500) NOT NULL, "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECFiltrosXPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "XPath" varchar(500) NOT NULL, "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECDocPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "Entidad" varchar(50) NOT NULL, "TipoEntidad" varchar(50) NOT NULL,
    "XPath" varchar(500) NOT NULL, "Estado" varchar(50) NOT NULL DEFAULT '', "SubEstado" varchar(50) NOT NULL DEFAULT '', "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECActividadesXPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "IdProceso" varchar(50) NOT NULL, "Actividad" varchar(50) NOT NULL,
    "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECExportarXPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "IdProceso" varchar(50) NOT NULL, "IdPlatilla" varchar(20),
    "Tipo" varchar(20), "Codigo" varchar(50), "IdLorrinix" varchar(20)
);
CREATE TABLE IF NOT EXISTS "SECImportarXPerfil" (
    "IdKatios" varchar(20) NOT NULL, "NomPerfil" varchar(50) NOT NULL, "IdProceso" varchar(50) NOT NULL, "IdPlatilla" varchar(20),
    "Tipo" varchar(20), "Codigo" varchar(50), "IdLorrinix" varchar(20)
);
-- Demo rows: three items of the loans form; ADMINISTRADOR has two of them (the approval of a
-- loan up to its amount, and the disbursement), the third (reversing a payment) it lacks.
INSERT INTO "SecLorrinix" ("IdSec", "Aplicacion", "Forma", "Control", "Descripcion") VALUES
    ('1001', 'PRESTAMOS', 'FRMPRESTAMO', 'BTNAPROBAR', 'Aprobar el prestamo'),
    ('1002', 'PRESTAMOS', 'FRMPRESTAMO', 'BTNDESEMBOLSAR', 'Desembolsar el prestamo'),
    ('1003', 'PRESTAMOS', 'FRMPRESTAMO', 'BTNREVERSAR', 'Reversar un pago')
ON CONFLICT DO NOTHING;
INSERT INTO "SecxPerfil" ("IdKatios", "NomPerfil", "IdSec", "Seleccion", "Autoriza1", "Autoriza2", "Valor") VALUES
    ('DEMO', 'ADMINISTRADOR', '1001', 1, 1, 0, 50000000),
    ('DEMO', 'ADMINISTRADOR', '1002', 1, 0, 0, 0)
ON CONFLICT DO NOTHING;

-- TBLPlantillasI: the company's import templates of each process (IdProceso), with their load type
-- (TCargue, 2 loads data) and format document (FRNKatios' imports and their template lists); a bank
-- line's templates are CuentasLinea.IdPlantilla, ids split by commas (SPLIT), of process CUENTAS.
CREATE TABLE IF NOT EXISTS "TBLPlantillasI" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IdProceso"   varchar(50)  NOT NULL,
    "IdPlantilla" varchar(20)  NOT NULL,
    "Descripcion" varchar(200),
    "TCargue"     varchar(10),
    "Formato"     text,
    "IdLorrinix"  varchar(20),
    PRIMARY KEY ("IdKatios", "IdProceso", "IdPlantilla")
);
-- SPLIT: the values of a list by its separator (SELECT VALUE FROM SPLIT(',', @Lista)); lower case, as
-- the stand-in sends a function in FROM under a name that no table declares.
CREATE OR REPLACE FUNCTION split("Separador" varchar, "Lista" varchar) RETURNS TABLE(value varchar)
LANGUAGE sql IMMUTABLE AS $$ SELECT trim(v) FROM unnest(string_to_array($2, $1)) v $$;
INSERT INTO "TBLPlantillasI" ("IdKatios", "IdProceso", "IdPlantilla", "Descripcion", "TCargue", "Formato") VALUES
    ('DEMO', 'CUENTAS', 'EXT', 'Extracto del banco', '2', '<FORMATO SEPARADOR=";"><CAMPO ID="1" NOMBRE="Fecha"/><CAMPO ID="2" NOMBRE="Valor"/></FORMATO>'),
    ('DEMO', 'CUENTAS', 'MOV', 'Movimientos del dia', '2', '<FORMATO SEPARADOR=","><CAMPO ID="1" NOMBRE="Referencia"/><CAMPO ID="2" NOMBRE="Valor"/></FORMATO>'),
    ('DEMO', 'CUENTAS', 'TAR', 'Extracto de tarjeta', '1', '<FORMATO SEPARADOR=";"><CAMPO ID="1" NOMBRE="Tarjeta"/></FORMATO>')
ON CONFLICT DO NOTHING;

-- TEstadosXActividad: the states of each process's activities (FRNKatios.empresa_EstadosPosibles),
-- with the documents of the people allowed to move them (CedulasPermisos, empty for anyone).
CREATE TABLE IF NOT EXISTS "TEstadosXActividad" (
    "IdKatios"         varchar(20)  NOT NULL,
    "IDProceso"        varchar(50)  NOT NULL,
    "Actividad"        varchar(50)  NOT NULL,
    "Estado"           varchar(50)  NOT NULL,
    "EstadoGeneral"    varchar(50),
    "CedulasPermisos"  varchar(500),
    PRIMARY KEY ("IdKatios", "IDProceso", "Actividad", "Estado")
);

-- SP_GETProcesosEmpresaV2Tbl (RNGral.empresa_Procesos, FRNLorrinix.empresa_ProcesosV3): the process's
-- state matrix as SP_GETProcesosEmpresa gives it, with only the changes the profile may make when a
-- profile is given.
CREATE OR REPLACE FUNCTION "SP_GETProcesosEmpresaV2Tbl"("IdLorrinix" varchar, "NomPerfil" varchar, "Tipo" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
WITH m AS (SELECT m.* FROM "TMatrizProceso" m WHERE m."IDKatios" = $1 AND m."IDProceso" = $3
           AND (coalesce($2, '') = '' OR EXISTS (SELECT 1 FROM "ProcesosXPerfil" x WHERE x."IdKatios" = m."IDKatios" AND x."NomPerfil" = $2
                AND x."IdProceso" = m."IDProceso" AND x."EstOrigen" = m."EstOrigen" AND x."SubEstOrigen" = m."SubEstadoOri"
                AND x."EstDestino" = m."EstDestino" AND x."SubEstDestino" = m."SubEstadoDes")))
SELECT xmlelement(name "PRO", xmlattributes($3 AS "IDProceso"),
       (SELECT xmlagg(xmlelement(name "ESTADO", xmlattributes(e."EstOrigen" AS "EstOrigen"),
               (SELECT xmlagg(xmlelement(name "SUBESTADO", xmlattributes(s."SubEstadoOri" AS "SubEstadoOri"),
                       (SELECT xmlagg(xmlelement(name "DESTINO", xmlattributes(d."SubEstadoOri" AS "SORIGEN", d."EstDestino" AS "EstDestino",
                                   d."SubEstadoDes" AS "SubEstadoDes", d."EstadoGeneral" AS "EstadoGeneral", d."Accion" AS "Accion", d."TRX" AS "TRX")))
                        FROM m d WHERE d."EstOrigen" = e."EstOrigen" AND d."SubEstadoOri" = s."SubEstadoOri")))
                FROM (SELECT DISTINCT "SubEstadoOri" FROM m WHERE m."EstOrigen" = e."EstOrigen") s)))
        FROM (SELECT DISTINCT "EstOrigen" FROM m) e))::text
WHERE EXISTS (SELECT 1 FROM m)
$$;

-- SP_GETTABLEROCONTROL (FRNKatios.get_tableroControlProcesos): the board of the company's process
-- instances (TProcesos) of the processes listed (Procesos, by commas; all when empty), of the person,
-- of a consecutive beginning with Busqueda and marked with the reason code NCausal, each filter when
-- given. Tipo 1 counts them by state (TABLERO); any other Tipo lists those of the state Tablero (PROCESO).
CREATE OR REPLACE FUNCTION "SP_GETTABLEROCONTROL"("IDKatios" varchar, "Procesos" varchar, "Tipo" integer, "Tablero" varchar,
    "TDoc" varchar DEFAULT '', "NDoc" varchar DEFAULT '', "Busqueda" varchar DEFAULT '', "NCausal" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
WITH p AS (SELECT t.* FROM "TProcesos" t WHERE t."IDKatios" = $1
    AND (coalesce($2, '') = '' OR t."IDProceso" = ANY (string_to_array(replace($2, ' ', ''), ',')))
    AND (coalesce($6, '') = '' OR (t."NDoc" = $6 AND (coalesce($5, '') = '' OR t."TDoc" = $5)))
    AND (coalesce($7, '') = '' OR t."Ctivo" LIKE $7 || '%')
    AND (coalesce($8, '') = '' OR EXISTS (SELECT 1 FROM "CausalesXProceso" c WHERE c."IdKatios" = t."IDKatios" AND c."Ctivo" = t."Ctivo" AND c."CNo"::text = $8)))
SELECT x FROM (
    SELECT 1 AS o, p."IDProceso", p."Estado", p."SubEstado", NULL AS "Ctivo",
           xmlelement(name "TABLERO", xmlattributes(p."IDProceso" AS "IDProceso", p."Estado" AS "Estado", p."SubEstado" AS "SubEstado", count(*) AS "Cantidad")) AS x
    FROM p WHERE $3 = 1 GROUP BY p."IDProceso", p."Estado", p."SubEstado"
    UNION ALL
    SELECT 2, p."IDProceso", p."Estado", p."SubEstado", p."Ctivo",
           xmlelement(name "PROCESO", xmlattributes(p."IDProceso" AS "IDProceso", p."Ctivo" AS "Ctivo", p."Estado" AS "Estado", p."SubEstado" AS "SubEstado",
                      p."EstadoGeneral" AS "EstadoGeneral", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", n."Nombres" AS "Nombres",
                      to_char(p."FechaHoraEstado", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaHoraEstado"))
    FROM p LEFT JOIN "Personas" n ON n."IdKatios" = p."IDKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE $3 <> 1 AND (coalesce($4, '') = '' OR p."Estado" = $4)) s
ORDER BY "IDProceso", "Estado", "SubEstado", "Ctivo"
$$;

-- SP_GETDiarioContableV4 (FRNLorrinix.empresa_ListaTrxsV3, ServGenerales' journal search): the
-- company's journal entries of the effective dates, by account, loan (its account or consecutive),
-- transaction kind (TRX.Tipo), state, client, user, sales agent and office, each filter when given;
-- Descripcion is the entry's memo, else its transaction's description.
CREATE OR REPLACE FUNCTION "SP_GETDiarioContableV4"("IdLorrinix" varchar, "Cuenta" varchar, "FechaI" date, "FechaF" date,
    "CtivoPrestamo" varchar DEFAULT NULL, "TP" varchar DEFAULT '', "Estado" varchar DEFAULT '', "NdocCliente" varchar DEFAULT '',
    "TdocCliente" varchar DEFAULT '', "NdocUsuarioActivo" varchar DEFAULT '', "TdocUsuarioActivo" varchar DEFAULT '',
    "NdocComercial" varchar DEFAULT '', "TdocComercial" varchar DEFAULT '', "Oficina" varchar DEFAULT '0',
    "CuentaGen" varchar DEFAULT '', "EsPadre" varchar DEFAULT '-1')
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Diario", xmlattributes(d."IdDiario" AS "IdDiario", d."IdTrx" AS "IdTrx", t."Tipo" AS "TipoTrx",
                      to_char(d."FechaEfectiva", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaEfectiva",
                      to_char(coalesce(d."FechaDia", d."FechaEfectiva"), 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaTransaccion",
                      d."Ctivo" AS "Ctivo", d."Valor" AS "Valor", d."Nombre" AS "Nombre", coalesce(d."Memo", '') AS "Memo", d."Cuenta" AS "Cuenta",
                      d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", coalesce(d."Ref2", '') AS "Estado", coalesce(d."IdSeguimiento", '') AS "IdSeguimiento",
                      CASE WHEN coalesce(d."IdSeguimiento", '') = '' THEN 1 ELSE 0 END AS "EsPadre",
                      coalesce(nullif(d."Memo", ''), t."Descripcion", '') AS "Descripcion"))
    FROM "Diario" d LEFT JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx"
    WHERE d."IdKatios" = $1 AND d."FechaEfectiva"::date BETWEEN $3 AND $4
      AND (coalesce($2, '') = '' OR d."Cuenta" = $2)
      AND (coalesce($5, '') = '' OR d."Cuenta" = $5 OR d."Ctivo"::text = $5)
      AND (coalesce($6, '') = '' OR t."Tipo" = $6)
      AND (coalesce($7, '') = '' OR d."Ref2" = $7)
      AND (coalesce($8, '') = '' OR (d."NDoc" = $8 AND (coalesce($9, '') = '' OR d."TDoc" = $9)))
    ORDER BY d."IdDiario"
$$;

-- SP_getEncDetalle (FRNKatios.getEncDetalle, ServGenerales' Diario/getEncDetalle): one posting header of
-- a journal entry (ROWKEY: its IdEncabezado, as SP_getDiarioEnc lists them) with the lines it posted
-- on the accounts.
CREATE OR REPLACE FUNCTION "SP_getEncDetalle"("IDKATIOS" varchar, "IDDIARIO" varchar, "ROWKEY" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "ENCABEZADO", xmlattributes(c."IdEncabezado" AS "IdEncabezado", c."IdTrx" AS "IdTrx", c."Valor" AS "Valor",
                      c."Referencia" AS "Referencia"),
           (SELECT xmlagg(xmlelement(name "DETALLE", xmlattributes(d."IdCuenta" AS "IdCuenta", d."NombreCuenta" AS "NombreCuenta",
                          d."CuentaContable" AS "CuentaContable", d."Debito" AS "Debito", d."Credito" AS "Credito", d."Memo" AS "Memo")) ORDER BY d."IdDetalle")
            FROM "ContaDetalle" d WHERE d."IdKatios" = c."IdKatios" AND d."IdDiario" = c."IdDiario" AND d."IdEncabezado" = c."IdEncabezado"))
    FROM "ContaENC" c WHERE c."IdKatios" = $1 AND c."IdDiario"::text = $2 AND c."IdEncabezado"::text = $3
$$;

-- TActividadesProcesos: the activities (states) of each process with their times, in minutes, to be
-- done on time (TiempoOK) and before a warning (TiempoAdvertencia) (RNBPM, FRNKatios' boards).
CREATE TABLE IF NOT EXISTS "TActividadesProcesos" (
    "IDKatios"          varchar(20)  NOT NULL,
    "IDProceso"         varchar(50)  NOT NULL,
    "Actividad"         varchar(50)  NOT NULL,
    "TiempoOK"          integer      DEFAULT 0,
    "TiempoAdvertencia" integer      DEFAULT 0,
    "Orden"             integer      DEFAULT 0,
    "Visible"           integer      DEFAULT 1,
    "Causales"          varchar(200) DEFAULT '',
    "MODIFICA"          integer      DEFAULT 1,
    "Link"              varchar(200),
    PRIMARY KEY ("IDKatios", "IDProceso", "Actividad")
);

-- CodigosDane: the country's departments and municipalities by their official (DANE) codes, the
-- reference data of addresses (RNGeneral.getCodigosDane, FRNKatios.get_CodigosDane).
CREATE TABLE IF NOT EXISTS "CodigosDane" (
    "Pais"            varchar(5)   NOT NULL,
    "CodDepartamento" varchar(5)   NOT NULL,
    "Departamento"    varchar(100) NOT NULL,
    "CodMunicipio"    varchar(10)  NOT NULL,
    "Municipio"       varchar(100) NOT NULL,
    PRIMARY KEY ("Pais", "CodMunicipio")
);

-- SP_GETCodigosDane: the municipalities of the country (CO when not given) and of the department when
-- given: each row the DANE element (read as XML by WE8Generales) and its columns (read as a table by RenveRex).
CREATE OR REPLACE FUNCTION "SP_GETCodigosDane"("Departamento" varchar DEFAULT '', "Pais" varchar DEFAULT '')
RETURNS TABLE("DANE" text, "CodDepartamento" varchar, "Departamento" varchar, "CodMunicipio" varchar, "Municipio" varchar)
LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DANE", xmlattributes(c."CodDepartamento" AS "CodDepartamento", c."Departamento" AS "Departamento",
               c."CodMunicipio" AS "CodMunicipio", c."Municipio" AS "Municipio"))::text, c."CodDepartamento", c."Departamento", c."CodMunicipio", c."Municipio"
    FROM "CodigosDane" c
    WHERE c."Pais" = coalesce(nullif($2, ''), 'CO') AND (coalesce($1, '') = '' OR c."CodDepartamento" = $1 OR c."Departamento" ILIKE $1)
    ORDER BY c."Departamento", c."Municipio"
$$;

INSERT INTO "CodigosDane" VALUES ('CO', '11', 'Bogota D.C.', '11001', 'Bogota'), ('CO', '76', 'Valle del Cauca', '76001', 'Cali'),
    ('CO', '76', 'Valle del Cauca', '76520', 'Palmira'), ('CO', '05', 'Antioquia', '05001', 'Medellin')
ON CONFLICT DO NOTHING;

-- Notificaciones: the messages queued by SP_ADDNotificacion (ServGenerales RNMensajeria, RenveRex
-- FRNKatios.InsertNotificacion) for a channel (PUSH, MAIL ...) and service, with their recipients,
-- text and attachments, waiting (ESPERA) until sent.
CREATE TABLE IF NOT EXISTS "Notificaciones" (
    "IdNotificacion" serial PRIMARY KEY,
    "IdKatios"      varchar(20) NOT NULL,
    "Canal"         varchar(20) NOT NULL,
    "IdSrv"         varchar(50),
    "Env"           text,
    "Msg"           text,
    "Adj"           text,
    "FecNot"        timestamp DEFAULT now(),
    "Estado"        varchar(20),
    "DescErro"      varchar(500),
    "IdProceso"     integer,
    "IdUbicacion"   varchar(20),
    "IdHub"         varchar(20)
);

-- SP_ADDNotificacion: queues one message; a channel is required.
CREATE OR REPLACE PROCEDURE "SP_ADDNotificacion"("IDKATIOS" varchar, "CANAL" varchar, "IDSRV" varchar, "ENV" text, "MSG" text,
    "ADJ" text DEFAULT NULL, "FECNOT" timestamp DEFAULT now(), "ESTADO" varchar DEFAULT 'ESPERA', "DESCERRO" varchar DEFAULT '',
    "IDPROCESO" integer DEFAULT 0, "IDUBICACION" varchar DEFAULT '', "IDHUB" varchar DEFAULT '')
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce("CANAL", '') = '' THEN
        RAISE EXCEPTION 'El canal de la notificacion es obligatorio';
    END IF;
    INSERT INTO "Notificaciones" ("IdKatios", "Canal", "IdSrv", "Env", "Msg", "Adj", "FecNot", "Estado", "DescErro", "IdProceso", "IdUbicacion", "IdHub")
    VALUES ("IDKATIOS", "CANAL", "IDSRV", "ENV", "MSG", "ADJ", coalesce("FECNOT", now()), "ESTADO", "DESCERRO", "IDPROCESO", "IDUBICACION", "IDHUB");
END $$;

-- ===== Documentos' export (personas): the accrual's details, by loan and installment =====
-- One installment of a loan billed by an accrual project (ADD_ProyCausarDetalle, PrisaDex's
-- ProyCausarDetalle) and the journal entry that booked it; Documentos' export of a loan's last
-- billing (RNExportar.procesarUltimaFacturacion) reads its latest IdDiario.
CREATE TABLE IF NOT EXISTS "ProyCausarDetalle" (
    "IdKatios"      varchar(20) NOT NULL,
    "Proyecto"      varchar(30) NOT NULL,
    "IdPrestamo"    numeric(18,0) NOT NULL,
    "NoCuota"       integer     NOT NULL,
    "ValorCuota"    numeric(18,2) DEFAULT 0,
    "ValorCapital"  numeric(18,2) DEFAULT 0,
    "ValorInteres"  numeric(18,2) DEFAULT 0,
    "XmlCuota"      text,
    "StatusDetalle" integer DEFAULT 0,
    "IdDiario"      bigint,
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IdKatios", "Proyecto", "IdPrestamo", "NoCuota")
);

-- Demo rows: the demo loan 990001's first two installments billed, each by its journal entry (numbered
-- far past the journal's counter) with the lines it posted.
INSERT INTO "Diario" ("IdKatios", "IdDiario", "FechaEfectiva", "FechaDia", "TDoc", "NDoc", "IdTrx", "Valor", "Cuenta", "Nombre", "Memo", "Ref2", "Ctivo") VALUES
    ('DEMO', 9000001, '2026-01-31', '2026-01-31', 'CC', '79000001', '0070', 475000, '6901', 'CC-79000001', 'Causacion cuota 1 prestamo 990001', 'CAUSADO', 1),
    ('DEMO', 9000002, '2026-02-28', '2026-02-28', 'CC', '79000001', '0070', 468000, '6901', 'CC-79000001', 'Causacion cuota 2 prestamo 990001', 'CAUSADO', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "ProyCausarDetalle" ("IdKatios", "Proyecto", "IdPrestamo", "NoCuota", "ValorCuota", "ValorCapital", "ValorInteres", "StatusDetalle", "IdDiario") VALUES
    ('DEMO', 'CAUSA-2026-01', 990001, 1, 475000, 375000, 100000, 1, 9000001),
    ('DEMO', 'CAUSA-2026-02', 990001, 2, 468000, 375000, 93000, 1, 9000002)
ON CONFLICT DO NOTHING;
INSERT INTO "Detalle" ("IdKatios", "IdDiario", "IdCuenta", "DBCR", "Valor", "Debito", "Credito")
SELECT 'DEMO', d, c, k, v, CASE k WHEN 2 THEN v ELSE 0 END, CASE k WHEN 1 THEN v ELSE 0 END
FROM (VALUES (9000001, 1002, 2, 475000), (9000001, 1003, 1, 475000), (9000002, 1002, 2, 468000), (9000002, 1003, 1, 468000)) x(d, c, k, v)
WHERE NOT EXISTS (SELECT 1 FROM "Detalle" e WHERE e."IdKatios" = 'DEMO' AND e."IdDiario" = x.d);
-- Documentos' document control and sales export (personas): two loans of a sales project (7001, in
-- 002_Documentos.sql) with their applications and their instalments' due dates; 990301 has paid two
-- instalments, 990302 none. The generated sheet of an exported application is the report CARATULA.
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "TipoPersona") VALUES
    ('DEMO', 'CC', '10990301', 'Rosa', 'Diaz', 'NATURAL'), ('DEMO', 'CC', '10990302', 'Jorge', 'Ruiz', 'NATURAL')
ON CONFLICT DO NOTHING;
INSERT INTO "SolicitudesxFondo" ("IdKatios", "IdSolicitud", "Fecha", "Valor", "Plazo", "Producto", "TDoc", "NDoc", "Descripcion") VALUES
    ('DEMO', '920101', '2026-01-10', 2400000, 6, 'LIBRANZA', 'CC', '10990301', 'Libranza Rosa Diaz'),
    ('DEMO', '920102', '2026-02-05', 1800000, 6, 'LIBRANZA', 'CC', '10990302', 'Libranza Jorge Ruiz')
ON CONFLICT DO NOTHING;
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "FechaInicial", "CapitalInicial", "SaldoCapital", "Plazo",
    "IdEstado", "Producto", "Ctivo", "Cpagadas", "Solicitud", "IdProyectoVenta") VALUES
    ('DEMO', 990301, 'CC', '10990301', 'Libranza Rosa Diaz', '2026-01-15', 2400000, 1600000, 6, 'VIGENTE', 'LIBRANZA', 301, 2, '920101', '7001'),
    ('DEMO', 990302, 'CC', '10990302', 'Libranza Jorge Ruiz', '2026-02-10', 1800000, 1800000, 6, 'VIGENTE', 'LIBRANZA', 302, 0, '920102', '7001')
ON CONFLICT DO NOTHING;
INSERT INTO "AmortizacionDesembolso" ("IdKatios", "IdPrestamo", "Cuota", "FechaVencimiento", "CapitalAlVencimiento")
SELECT 'DEMO', p, c, f + make_interval(months => c), k - k * c / 6
FROM (VALUES (990301, date '2026-01-15', 2400000), (990302, date '2026-02-10', 1800000)) x(p, f, k), generate_series(1, 6) c
WHERE NOT EXISTS (SELECT 1 FROM "AmortizacionDesembolso" a WHERE a."IdKatios" = 'DEMO' AND a."IdPrestamo" = x.p);
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES ('DEMO', 730, '2', 'Caratula de la solicitud', 'Caratula.mrt')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', 'CARATULA', 730, 'Caratula de la solicitud exportada')
ON CONFLICT DO NOTHING;
