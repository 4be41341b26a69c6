-- ===================================================================================================
-- IntegracionLantelio: the ERP webhook's configuration (ConfigWebhooks) and the procedures that
-- turn M3's processes (sales, returns, transfers, adjustments, payments) into the documents that
-- RNWebHooks posts to the ERP. M3's process tables are created here, the first part whose
-- procedures read them (M3 writes them too; db/012_M3.sql holds its store).
-- ===================================================================================================

-- The webhook of each action (IdWebhook = the action: INVOICE, PAYMENT, PERSONA ...): Config is
-- <CONFIG><URL/><TOKEN/><DINAMICA/><ACCIONPOST/></CONFIG>. DINAMICA names the M3PDinamicas value
-- where the ERP's DocEntry is kept (and that marks the process as sent); ACCIONPOST the action
-- posted next for the same process.
CREATE TABLE IF NOT EXISTS "ConfigWebhooks" (
    "IdKatios"  varchar(20) NOT NULL,
    "IdWebhook" varchar(30) NOT NULL,
    "Config"    text        NOT NULL,
    PRIMARY KEY ("IdKatios", "IdWebhook")
);

-- An M3 process: one document (IdM3) in one process type (TMIdProceso: VENTA, CFT, CANCAP ...).
CREATE TABLE IF NOT EXISTS "M3Procesos" (
    "IdKatios"       varchar(20)   NOT NULL,
    "IdM3"           varchar(40)   NOT NULL,
    "TMIdProceso"    varchar(20)   NOT NULL,
    "Fecha"          timestamp     NOT NULL DEFAULT localtimestamp,
    "TipoTercero"    integer       DEFAULT 0,
    "TDoc"           varchar(5),
    "NDoc"           varchar(30),
    "Ubic1"          varchar(20),
    "Ubic2"          varchar(20),
    "ValorNeto"      numeric(18,2) DEFAULT 0,
    "Valor"          numeric(18,2) DEFAULT 0,
    "ValOtraClasi"   numeric(18,2) DEFAULT 0,
    "IDDiario"       varchar(30),
    "IDDiarioCierre" varchar(30),
    "EstadoAnt"      varchar(20),
    "SubEstadoAnt"   varchar(20),
    "EstadoDes"      varchar(20),
    "SubEstadoDes"   varchar(20),
    "TipoTRX"        varchar(20),
    "NombreArchivo"  varchar(200),
    "IDHub"          varchar(20),
    "Actividad"      varchar(30),
    "IdLorrinix"     varchar(20)  ,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso")
);

-- The process's items; their amounts are detail concepts (CANTIDAD, PUNIT, TOTALIMPUNIT ...).
CREATE TABLE IF NOT EXISTS "M3PEncItems" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdM3"         varchar(40) NOT NULL,
    "TMIdProceso"  varchar(20) NOT NULL,
    "ID"           integer     NOT NULL,
    "IdProducto"   varchar(40),
    "Lote"         varchar(40),
    "Orden"        integer     DEFAULT 0,
    "Nombre"       varchar(200),
    "CodigoBarras" varchar(60),
    "IdEnvio"      integer     DEFAULT 0,
    "IdEncPadre"   integer     DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "ID")
);

CREATE TABLE IF NOT EXISTS "M3PDetalleItems" (
    "IdKatios"       varchar(20) NOT NULL,
    "IdM3"           varchar(40) NOT NULL,
    "TMIdProceso"    varchar(20) NOT NULL,
    "IdEnc"          integer     NOT NULL,
    "NombreConcepto" varchar(40) NOT NULL,
    "Valor"          varchar(60),
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "IdEnc", "NombreConcepto")
);

-- The process's payments (IdTipoPago 1 is cash).
CREATE TABLE IF NOT EXISTS "M3PEncFP" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdM3"         varchar(40) NOT NULL,
    "TMIdProceso"  varchar(20) NOT NULL,
    "ID"           integer     NOT NULL,
    "IdTipoPago"   integer     NOT NULL,
    "Valor"        varchar(30),
    "Descripcion"  varchar(200),
    "Estado"       varchar(20),
    "ValCambio"    numeric(18,2) DEFAULT 0,
    "ValOtraClasi" numeric(18,2) DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "ID")
);

-- Named values of a process (FEGENERADA with the invoice's UUID, the ERP's ids, the buyer's name ...).
CREATE TABLE IF NOT EXISTS "M3PDinamicas" (
    "IdKatios"    varchar(20) NOT NULL,
    "IdM3"        varchar(40) NOT NULL,
    "TMIdProceso" varchar(20) NOT NULL,
    "Nombre"      varchar(60) NOT NULL,
    "Valor"       varchar(500),
    "IdLorrinix"  varchar(20),  -- M3 getM3ProcesoByIdPrestamo joins it with M3Procesos' under this name
    PRIMARY KEY ("IdKatios", "IdM3", "TMIdProceso", "Nombre")
);

-- M3_AUDINAMICAS (callers: RNWebHooks with @iIdKatios, M3 RNM3 with @iIdLorrinix): adds or
-- updates a named value of a process.
CREATE OR REPLACE FUNCTION "M3_AUDINAMICAS"("iIdKatios" varchar DEFAULT NULL, "iIdLorrinix" varchar DEFAULT NULL, "iIdM3" varchar DEFAULT NULL,
    "iTMIdProceso" varchar DEFAULT NULL, "iNombre" varchar DEFAULT NULL, "iValor" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "M3PDinamicas" ("IdKatios", "IdM3", "TMIdProceso", "Nombre", "Valor")
    VALUES (coalesce("iIdKatios", "iIdLorrinix"), "iIdM3", coalesce("iTMIdProceso", ''), "iNombre", coalesce("iValor", ''))
    ON CONFLICT ("IdKatios", "IdM3", "TMIdProceso", "Nombre") DO UPDATE SET "Valor" = excluded."Valor";
END $$;

-- A value of a process's dynamics, whatever its process (the grouped documents keep theirs under '').
CREATE OR REPLACE FUNCTION "lantelio_dinamica"(pk varchar, pidm3 varchar, pnombre varchar)
RETURNS varchar LANGUAGE sql STABLE AS $$
    SELECT d."Valor" FROM "M3PDinamicas" d WHERE d."IdKatios" = pk AND d."IdM3" = pidm3 AND d."Nombre" = pnombre ORDER BY d."TMIdProceso" DESC LIMIT 1
$$;

-- The DINAMICA that the webhook of an action keeps the ERP's id under.
CREATE OR REPLACE FUNCTION "lantelio_dinamicaWebhook"(pk varchar, paccion varchar)
RETURNS varchar LANGUAGE sql STABLE AS $$
    SELECT (xpath('/CONFIG/DINAMICA/text()', c."Config"::xml))[1]::text FROM "ConfigWebhooks" c WHERE c."IdKatios" = pk AND c."IdWebhook" = paccion
$$;

CREATE OR REPLACE FUNCTION "lantelio_concepto"(pk varchar, pidm3 varchar, pproceso varchar, penc integer, pconcepto varchar)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT d."Valor"::numeric FROM "M3PDetalleItems" d WHERE d."IdKatios" = pk AND d."IdM3" = pidm3
                       AND d."TMIdProceso" = pproceso AND d."IdEnc" = penc AND d."NombreConcepto" = pconcepto), 0)
$$;

-- The GenericProcess document (GenericProcess.cargarDesdeXML) of one process or of several
-- documents of one journal (pidm3 a comma-separated list, pproceso NULL): the header of the first,
-- the lines of all. Transfers name the warehouses on both sides. An empty RESPUESTA when there is
-- no such process (the callers answer "No hay información"); so the payment and the customers.
CREATE OR REPLACE FUNCTION "lantelio_xmlGenericProcess"(pk varchar, pidm3 varchar, pproceso varchar, paccion varchar, ptraslado boolean)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    WITH docs AS (
        SELECT p.*, row_number() OVER (ORDER BY p."Fecha", p."IdM3") AS n FROM "M3Procesos" p
         WHERE p."IdKatios" = pk AND p."IdM3" = ANY (string_to_array(pidm3, ',')) AND (pproceso IS NULL OR p."TMIdProceso" = pproceso)),
    lineas AS (
        SELECT i."Nombre", i."IdProducto", d."Ubic1", d."Ubic2", d.n, i."ID", row_number() OVER (ORDER BY d.n, i."ID") - 1 AS linea,
               "lantelio_concepto"(pk, i."IdM3", i."TMIdProceso", i."ID", 'CANTIDAD') AS cant,
               "lantelio_concepto"(pk, i."IdM3", i."TMIdProceso", i."ID", 'PUNIT') AS punit,
               "lantelio_concepto"(pk, i."IdM3", i."TMIdProceso", i."ID", 'TOTALIMPUNIT') AS imp
          FROM docs d JOIN "M3PEncItems" i ON i."IdKatios" = d."IdKatios" AND i."IdM3" = d."IdM3" AND i."TMIdProceso" = d."TMIdProceso")
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "GenericProcess",
               xmlattributes(h."Fecha" AS "DocDate", h."Fecha" AS "DocDueDate", h."NDoc" AS "CardCode",
                   coalesce(nullif(trim(coalesce("lantelio_dinamica"(pk, h."IdM3", 'ENV_FIRSTNAME'), '') || ' ' || coalesce("lantelio_dinamica"(pk, h."IdM3", 'ENV_LASTNAME'), '')), ''), h."NDoc") AS "CardName",
                   paccion || ' ' || pidm3 AS "JournalMemo", pidm3 AS "FolioPOS", h."IDDiario" AS "SecuenciaPOS", 0 AS "SalesPersonCode",
                   CASE WHEN ptraslado THEN h."Ubic1" END AS "FromWarehouse", CASE WHEN ptraslado THEN h."Ubic2" END AS "ToWarehouse", 0 AS "DocType"),
               (SELECT xmlagg(xmlelement(name "Lines", xmlattributes(l.linea AS "LineNum", l."IdProducto" AS "ItemCode",
                         l."Nombre" AS "ItemDescription", l.cant AS "Quantity", l.punit + l.imp AS "PriceAfterVAT", l.punit AS "UnitPrice",
                         'IVA' || round(CASE WHEN l.punit = 0 THEN 0 ELSE l.imp * 100 / l.punit END) AS "TaxCode", 0 AS "DiscountPercent",
                         round(CASE WHEN l.punit = 0 THEN 0 ELSE l.imp * 100 / l.punit END, 2) AS "TaxPercentage",
                         CASE WHEN ptraslado THEN l."Ubic2" ELSE l."Ubic1" END AS "WarehouseCode", CASE WHEN ptraslado THEN l."Ubic1" END AS "FromWarehouseCode"))
                         ORDER BY l.n, l."ID") FROM lineas l))
      FROM docs h WHERE h.n = 1))::text
$$;

CREATE OR REPLACE FUNCTION "lantelio_GetGeneericProcess"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlGenericProcess"("IDKATIOS", "IDM3", "IDPROCESO", "ACCION", false) $$;

CREATE OR REPLACE FUNCTION "lantelio_GetGeneericProcessAjuste"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlGenericProcess"("IDKATIOS", "IDM3", "IDPROCESO", "ACCION", false) $$;

CREATE OR REPLACE FUNCTION "lantelio_GetGeneericProcessStockTransfer"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlGenericProcess"("IDKATIOS", "IDM3", "IDPROCESO", "ACCION", true) $$;

CREATE OR REPLACE FUNCTION "lantelio_GetGenericProcessAgrp"("IDKATIOS" varchar, "IDM3" varchar, "IDDIARIO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlGenericProcess"("IDKATIOS", "IDM3", NULL, "ACCION", false) $$;

-- The Payment document (Payment.cargarDesdeXML) of one process or of a journal's documents: cash
-- (IdTipoPago 1) as CashSum, the other forms as CreditCards, and the ERP invoices it pays.
CREATE OR REPLACE FUNCTION "lantelio_xmlPayment"(pk varchar, pidm3 varchar, pproceso varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    WITH docs AS (
        SELECT p.*, row_number() OVER (ORDER BY p."Fecha", p."IdM3") AS n FROM "M3Procesos" p
         WHERE p."IdKatios" = pk AND p."IdM3" = ANY (string_to_array(pidm3, ',')) AND (pproceso IS NULL OR p."TMIdProceso" = pproceso)),
    pagos AS (
        SELECT f.* FROM docs d JOIN "M3PEncFP" f ON f."IdKatios" = d."IdKatios" AND f."IdM3" = d."IdM3" AND f."TMIdProceso" = d."TMIdProceso")
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "Payment",
               xmlattributes(h."Fecha" AS "DocDate", pidm3 AS "FolioPOS", h."Fecha" AS "TaxDate", h."IDDiario" AS "SecuenciaPOS", h."NDoc" AS "CardCode",
                   h."NDoc" AS "CardName", (SELECT coalesce(sum(f."Valor"::numeric), 0) FROM pagos f WHERE f."IdTipoPago" = 1) AS "CashSum",
                   pidm3 AS "Reference1", h."IDDiario" AS "Reference2", 'M3 ' || h."TMIdProceso" AS "Remarks"),
               (SELECT xmlagg(xmlelement(name "CreditCards", xmlattributes(f."IdTipoPago" AS "CreditCardId", f."Descripcion" AS "VoucherNum",
                         to_char(h."Fecha", 'YYYY-MM-DD') AS "Fecha", f."Valor"::numeric AS "Sum")) ORDER BY f."ID") FROM pagos f WHERE f."IdTipoPago" <> 1),
               (SELECT xmlagg(xmlelement(name "Invoices", xmlattributes(v.doc AS "DocEntry", v."Valor" AS "SumApplied")))
                  FROM (SELECT "lantelio_dinamica"(pk, d."IdM3", 'IdInvoiceSAP') AS doc, d."Valor" FROM docs d) v WHERE v.doc IS NOT NULL))
      FROM docs h WHERE h.n = 1))::text
$$;

CREATE OR REPLACE FUNCTION "lantelio_getPayment"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlPayment"("IDKATIOS", "IDM3", "IDPROCESO") $$;

CREATE OR REPLACE FUNCTION "lantelio_getPaymentAgrp"("IDKATIOS" varchar, "IDM3" varchar, "IDDIARIO" varchar, "ACCION" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$ SELECT "lantelio_xmlPayment"("IDKATIOS", "IDM3", NULL) $$;

-- The invoices (DATO2 FEGENERADA) or credit notes (NCGENERADA) stamped in a date range that the
-- ERP has not received yet (no value under the DINAMICA of the INVOICE or CREDITNOTE webhook).
CREATE OR REPLACE FUNCTION "lantelio_getFEoNCPendientes"("IDKATIOS" varchar, "FECHAINICIO" varchar, "FECHAFIN" varchar, "DATO2" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3P", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "TMIdProceso")) ORDER BY p."Fecha", p."IdM3"))::text
      FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND p."Fecha"::date BETWEEN "FECHAINICIO"::date AND "FECHAFIN"::date
       AND EXISTS (SELECT 1 FROM "M3PDinamicas" d WHERE d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = "DATO2")
       AND NOT EXISTS (SELECT 1 FROM "M3PDinamicas" d WHERE d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso"
                          AND d."Nombre" = "lantelio_dinamicaWebhook"("IDKATIOS", CASE "DATO2" WHEN 'FEGENERADA' THEN 'INVOICE' ELSE 'CREDITNOTE' END))
    HAVING count(*) > 0
$$;

-- The grouped invoices of a date range: one FE a stamped invoice (its UUID, under DATO2), with the
-- documents it covers as text ("A1,A2,") and the journal that closed them; only those whose
-- documents the ERP has not received under the INVOICEAGRP webhook's DINAMICA.
CREATE OR REPLACE FUNCTION "lantelio_getFEAgrpGenerico"("IDKATIOS" varchar, "FECHAINICIO" varchar, "FECHAFIN" varchar, "DATO2" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "FE", xmlattributes(g.diario AS "IdDiario", g.uuid AS "UUID"), g.docs) ORDER BY g.diario))::text
      FROM (SELECT min(coalesce(p."IDDiarioCierre", p."IDDiario")) AS diario, d."Valor" AS uuid, string_agg(p."IdM3" || ',', '' ORDER BY p."IdM3") AS docs
              FROM "M3Procesos" p JOIN "M3PDinamicas" d ON d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = "DATO2"
             WHERE p."IdKatios" = "IDKATIOS" AND p."Fecha"::date BETWEEN "FECHAINICIO"::date AND "FECHAFIN"::date
             GROUP BY d."Valor"
            HAVING bool_and("lantelio_dinamica"("IDKATIOS", p."IdM3", "lantelio_dinamicaWebhook"("IDKATIOS", 'INVOICEAGRP')) IS NULL)) g
    HAVING count(*) > 0
$$;

-- The processes of one type (IDPROCESO) in a date range that the ERP has no id for (IdInvoiceSAP).
CREATE OR REPLACE FUNCTION "lantelio_getProcesosSinIdInvoiceSAP"("IDKATIOS" varchar, "FECHAINICIO" varchar, "FECHAFIN" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3P", xmlattributes(p."IdM3" AS "IdM3", p."TMIdProceso" AS "TMIdProceso")) ORDER BY p."Fecha", p."IdM3"))::text
      FROM "M3Procesos" p
     WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" AND p."Fecha"::date BETWEEN "FECHAINICIO"::date AND "FECHAFIN"::date
       AND NOT EXISTS (SELECT 1 FROM "M3PDinamicas" d WHERE d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = 'IdInvoiceSAP')
    HAVING count(*) > 0
$$;

-- The transfers of one type in a date range with a leg the ERP has no id for: IdSAPEnvio (sent)
-- and IdSAPRec (received), the text NULL where missing.
CREATE OR REPLACE FUNCTION "lantelio_getProcesosSinIdInvoiceSAPTransfer"("IDKATIOS" varchar, "FECHAINICIO" varchar, "FECHAFIN" varchar, "IDPROCESO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "M3P", xmlattributes(t."IdM3" AS "IdM3", t."TMIdProceso" AS "TMIdProceso",
               coalesce(t.envio, 'NULL') AS "IdSAPEnvio", coalesce(t.rec, 'NULL') AS "IdSAPRec")) ORDER BY t."Fecha", t."IdM3"))::text
      FROM (SELECT p."IdM3", p."TMIdProceso", p."Fecha",
                   (SELECT d."Valor" FROM "M3PDinamicas" d WHERE d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = 'IdSAPEnvio') AS envio,
                   (SELECT d."Valor" FROM "M3PDinamicas" d WHERE d."IdKatios" = p."IdKatios" AND d."IdM3" = p."IdM3" AND d."TMIdProceso" = p."TMIdProceso" AND d."Nombre" = 'IdSAPRec') AS rec
              FROM "M3Procesos" p
             WHERE p."IdKatios" = "IDKATIOS" AND p."TMIdProceso" = "IDPROCESO" AND p."Fecha"::date BETWEEN "FECHAINICIO"::date AND "FECHAFIN"::date) t
     WHERE t.envio IS NULL OR t.rec IS NULL
    HAVING count(*) > 0
$$;

-- The customers the ERP has not received (PERIdUsuarioValidado not '1'; migrarPersonas marks them).
-- Personas is RenveRex's (db/009, loaded later): plpgsql reads it only when called.
CREATE OR REPLACE FUNCTION "lantelio_GetPersonasAMigrar"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN QUERY
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "Persona", xmlattributes(p."NDoc" AS "CardCode",
               trim(coalesce(p."Nombres", '') || ' ' || coalesce(p."Apellidos", '')) AS "CardName", p."TipoPersona" AS "GroupCode",
               p."Celular" AS "Phone1", p."Email" AS "EmailAddress", p."NDoc" AS "FederalTaxID")) ORDER BY p."NDoc"))::text
      FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND coalesce(p."PERIdUsuarioValidado", '0') <> '1';
END $$;

-- The demo company's webhooks: the ERP's replacement (stubs/ErpWebhook) on 127.0.0.1:8153.
INSERT INTO "ConfigWebhooks" ("IdKatios", "IdWebhook", "Config")
SELECT 'DEMO', w.id, '<CONFIG><URL>http://127.0.0.1:8153/erp/' || w.coleccion || '</URL><TOKEN>demo-erp-token</TOKEN>'
       || coalesce('<DINAMICA>' || w.dinamica || '</DINAMICA>', '') || coalesce('<ACCIONPOST>' || w.post || '</ACCIONPOST>', '') || '</CONFIG>'
  FROM (VALUES ('ORDER', 'Orders', NULL, NULL), ('INVOICE', 'Invoices', 'IdInvoiceSAP', 'PAYMENT'), ('SOLOINVOICE', 'Invoices', 'IdInvoiceSAP', NULL),
               ('INVOICEAGRP', 'Invoices', 'IdInvoiceSAP', NULL), ('CRAPARTADO', 'Invoices', 'IdInvoiceSAP', NULL),
               ('CREDITNOTE', 'CreditNotes', 'IdInvoiceSAP', NULL), ('RETURN', 'CreditNotes', 'IdInvoiceSAP', NULL),
               ('DELIVERY', 'DeliveryNotes', 'IdInvoiceSAP', NULL), ('LQAPARTADO', 'DeliveryNotes', 'IdInvoiceSAP', NULL), ('RETURN-DEL', 'Returns', 'IdInvoiceSAP', NULL),
               ('PAYMENT', 'IncomingPayments', 'IdPaymentSAP', NULL), ('PAYMENTNC', 'IncomingPayments', 'IdPaymentSAP', NULL),
               ('ABAPARTADO', 'IncomingPayments', 'IdPaymentSAP', NULL), ('PAYMENTEAGRP', 'IncomingPayments', 'IdPaymentSAP', NULL),
               ('TRANSFER', 'StockTransfers', 'IdInvoiceSAP', NULL), ('SOLITRAS', 'StockTransfers', 'IdInvoiceSAP', NULL),
               ('TRANSTO200', 'StockTransfers', 'IdSAPEnvio', NULL), ('TRANSFROM200', 'StockTransfers', 'IdSAPRec', NULL),
               ('AJUSTEIN', 'InventoryGenEntries', 'IdInvoiceSAP', NULL), ('AJUSTEPOSI', 'InventoryGenEntries', 'IdInvoiceSAP', NULL),
               ('AJUSTEOUT', 'InventoryGenExits', 'IdInvoiceSAP', NULL), ('AJUSTENEGA', 'InventoryGenExits', 'IdInvoiceSAP', NULL),
               ('PERSONA', 'BusinessPartners', NULL, NULL)) AS w(id, coleccion, dinamica, post)
ON CONFLICT DO NOTHING;

-- The demo company's processes: two stamped sales (one paid in cash, one by card), a sale closed
-- into a grouped invoice, a shipment (CFT) and a transfer to the warehouse 200.
INSERT INTO "M3Procesos" ("IdKatios", "IdM3", "TMIdProceso", "Fecha", "TDoc", "NDoc", "Ubic1", "Ubic2", "ValorNeto", "Valor", "IDDiario", "IDDiarioCierre") VALUES
('DEMO', 'DEMO-V1', 'VENTA', '2026-11-03 10:15', 'CC', '80000001', '100', NULL, 300.00, 348.00, '5001', NULL),
('DEMO', 'DEMO-V2', 'VENTA', '2026-11-04 17:40', 'CC', '80000002', '100', NULL, 150.00, 174.00, '5002', NULL),
('DEMO', 'DEMO-V3', 'VENTA', '2026-11-05 12:00', 'CC', '80000003', '100', NULL, 100.00, 116.00, '5003', '6001'),
('DEMO', 'DEMO-E1', 'CFT', '2026-11-06 09:30', 'CC', '80000001', '100', NULL, 100.00, 116.00, '5004', NULL),
('DEMO', 'DEMO-T1', 'M3TRL', '2026-11-06 11:00', 'CC', '80000001', '100', '200', 0, 0, '5005', NULL)
ON CONFLICT DO NOTHING;

INSERT INTO "M3PEncItems" ("IdKatios", "IdM3", "TMIdProceso", "ID", "IdProducto", "Nombre") VALUES
('DEMO', 'DEMO-V1', 'VENTA', 1, 'SKU-001', 'Camisa azul'), ('DEMO', 'DEMO-V1', 'VENTA', 2, 'SKU-002', 'Pantalon gris'),
('DEMO', 'DEMO-V2', 'VENTA', 1, 'SKU-003', 'Gorra'), ('DEMO', 'DEMO-V3', 'VENTA', 1, 'SKU-001', 'Camisa azul'),
('DEMO', 'DEMO-E1', 'CFT', 1, 'SKU-001', 'Camisa azul'), ('DEMO', 'DEMO-E1', 'CFT', 2, 'SKU-003', 'Gorra'),
('DEMO', 'DEMO-T1', 'M3TRL', 1, 'SKU-002', 'Pantalon gris')
ON CONFLICT DO NOTHING;

INSERT INTO "M3PDetalleItems" ("IdKatios", "IdM3", "TMIdProceso", "IdEnc", "NombreConcepto", "Valor") VALUES
('DEMO', 'DEMO-V1', 'VENTA', 1, 'CANTIDAD', '2'), ('DEMO', 'DEMO-V1', 'VENTA', 1, 'PUNIT', '100'), ('DEMO', 'DEMO-V1', 'VENTA', 1, 'TOTALIMPUNIT', '16'),
('DEMO', 'DEMO-V1', 'VENTA', 2, 'CANTIDAD', '1'), ('DEMO', 'DEMO-V1', 'VENTA', 2, 'PUNIT', '100'), ('DEMO', 'DEMO-V1', 'VENTA', 2, 'TOTALIMPUNIT', '16'),
('DEMO', 'DEMO-V2', 'VENTA', 1, 'CANTIDAD', '3'), ('DEMO', 'DEMO-V2', 'VENTA', 1, 'PUNIT', '50'), ('DEMO', 'DEMO-V2', 'VENTA', 1, 'TOTALIMPUNIT', '8'),
('DEMO', 'DEMO-V3', 'VENTA', 1, 'CANTIDAD', '1'), ('DEMO', 'DEMO-V3', 'VENTA', 1, 'PUNIT', '100'), ('DEMO', 'DEMO-V3', 'VENTA', 1, 'TOTALIMPUNIT', '16'),
('DEMO', 'DEMO-E1', 'CFT', 1, 'CANTIDAD', '-1'), ('DEMO', 'DEMO-E1', 'CFT', 1, 'PUNIT', '-100'), ('DEMO', 'DEMO-E1', 'CFT', 1, 'TOTALIMPUNIT', '-16'),
('DEMO', 'DEMO-E1', 'CFT', 2, 'CANTIDAD', '2'), ('DEMO', 'DEMO-E1', 'CFT', 2, 'PUNIT', '50'), ('DEMO', 'DEMO-E1', 'CFT', 2, 'TOTALIMPUNIT', '8'),
('DEMO', 'DEMO-T1', 'M3TRL', 1, 'CANTIDAD', '4'), ('DEMO', 'DEMO-T1', 'M3TRL', 1, 'PUNIT', '100'), ('DEMO', 'DEMO-T1', 'M3TRL', 1, 'TOTALIMPUNIT', '16')
ON CONFLICT DO NOTHING;

INSERT INTO "M3PEncFP" ("IdKatios", "IdM3", "TMIdProceso", "ID", "IdTipoPago", "Valor", "Descripcion", "Estado") VALUES
('DEMO', 'DEMO-V1', 'VENTA', 1, 1, '348.00', 'Efectivo', 'PAGADO'),
('DEMO', 'DEMO-V2', 'VENTA', 1, 4, '174.00', '004512', 'PAGADO'),
('DEMO', 'DEMO-V3', 'VENTA', 1, 1, '116.00', 'Efectivo', 'PAGADO')
ON CONFLICT DO NOTHING;

INSERT INTO "M3PDinamicas" ("IdKatios", "IdM3", "TMIdProceso", "Nombre", "Valor") VALUES
('DEMO', 'DEMO-V1', 'VENTA', 'FEGENERADA', '6F1C2A10-0001-4C55-9A11-000000000001'), ('DEMO', 'DEMO-V1', 'VENTA', 'ENV_FIRSTNAME', 'Ana'),
('DEMO', 'DEMO-V1', 'VENTA', 'ENV_LASTNAME', 'Lopez'),
('DEMO', 'DEMO-V2', 'VENTA', 'FEGENERADA', '6F1C2A10-0002-4C55-9A11-000000000002'),
('DEMO', 'DEMO-V3', 'VENTA', 'FEGENERADA', '6F1C2A10-0003-4C55-9A11-000000000003')
ON CONFLICT DO NOTHING;
