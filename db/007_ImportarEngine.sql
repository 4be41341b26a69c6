-- ImportarEngine's templates (servgen): CodReportes holds each template's document (an import's
-- PROCESAMIENTO, a translation's TRADUCCION, a report's definition) and RPTemplate names it for
-- the company by its prefix or report id (IdRep). ImpEngine and TradEngine read the document of
-- the file's prefix; ServGenerales' reports read it by report id.
CREATE TABLE IF NOT EXISTS "CodReportes" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdCodigo"      integer      NOT NULL,
    "Tipo"          varchar(20),
    "Descripcion"   varchar(200),
    "Codigo"        text         NOT NULL,
    PRIMARY KEY ("IdKatios", "IdCodigo")
);
CREATE TABLE IF NOT EXISTS "RPTemplate" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdRep"         varchar(50)  NOT NULL,
    "IdCodigo"      integer      NOT NULL,
    "Descripcion"   varchar(200),
    "ClaveValid"    varchar(50),    -- get_template_reporte: the validation key of the mail a report goes in
    "Adicionales"   text,           -- M3's hub notifications: the report's extra definition
    "Accion"        varchar(50),    -- RNReporteBI.getReportesByFiltrHub
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IdKatios", "IdRep")
);

-- Codes of an item (barcodes, outside ids): IdCodigo names the kind of code.
CREATE TABLE IF NOT EXISTS "M3CodsXPRD" (
    "IdKatios"   varchar(20)  NOT NULL,
    "IdCodigo"   varchar(50)  NOT NULL,
    "SKU"        varchar(50)  NOT NULL,
    "Lote"       varchar(20)  NOT NULL DEFAULT '1',
    "Valor"      varchar(100) NOT NULL,
    "Cantidad"   varchar(20)  NOT NULL DEFAULT '1',
    "IdLorrinix" varchar(20),
    PRIMARY KEY ("IdKatios", "IdCodigo", "SKU", "Lote")
);

-- ===================================================================================================
-- TRXINTEGRACIONES: the transactions of an integration (Integraciones, db/011): per connection
-- (IdConexion) and transaction (TRX: ACTOFER, CREARPRD, TOKEN, TOKEN<shop> ...) its request template
-- (RPTEMPLATEIN), what the last call left (RPTEMPLATEOUT: the channel's access token for TOKEN) and
-- when (FUltActualizacion: the offers sent since then are sent again). Callers: ImportarEngine
-- (the token of a query), M3 (COUCHDB ACTPRDS) and Websites' connectors.
-- ===================================================================================================
CREATE TABLE IF NOT EXISTS "TRXINTEGRACIONES" (
    "IdKatios"          varchar(20) NOT NULL,
    "IdConexion"        varchar(30) NOT NULL,
    "TRX"               varchar(40) NOT NULL,
    "RPTEMPLATEIN"      text,
    "RPTEMPLATEOUT"     text,
    "FUltActualizacion" timestamp   DEFAULT '2000-01-01',
    "IdLorrinix"        varchar(20),
    PRIMARY KEY ("IdKatios", "IdConexion", "TRX")
);

-- get_template_reporte (RNReporteBI, M3's RNProcesoM3): the report's template (CodeHTML, its document
-- in CodReportes) with its extras and validation key; every template of the company when IDREP is empty.
CREATE OR REPLACE FUNCTION "get_template_reporte"("IDKATIOS" varchar, "IDREP" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RPTemplate", xmlattributes(r."IdRep" AS "IdRep", r."Descripcion" AS "Descripcion", c."Codigo" AS "CodeHTML",
                      c."Tipo" AS "Tipo", coalesce(r."Adicionales", '') AS "Adicionales", coalesce(r."ClaveValid", '') AS "ClaveValid", r."Accion" AS "Accion"))
    FROM "RPTemplate" r JOIN "CodReportes" c ON c."IdKatios" = r."IdKatios" AND c."IdCodigo" = r."IdCodigo"
    WHERE r."IdKatios" = $1 AND (coalesce($2, '') = '' OR r."IdRep" = $2) ORDER BY r."IdRep"
$$;

-- Demo rows: the catalogue import of DEMO (files CAT_*.txt: code;name;brand, from the second line).
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 701, 'IMPORTAR', 'Catalogo de productos (txt)',
     '<PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>2</LineaInicialInformacion>'
     '<TipoArchivo>txt</TipoArchivo><TipoProcesoaRealizar>CATALOGO</TipoProcesoaRealizar><PrefijoGeneracion>CAT</PrefijoGeneracion></CONFIG>'
     '<PLANTILLA><NODOS><NODO KEY="Codigo" NOMBREELEMENTO="Producto" NOCOLUMNA="N/A"><ATRIBUTOS>'
     '<ATR NOMBREELEMENTO="Codigo" NOCOLUMNA="0"/><ATR NOMBREELEMENTO="Nombre" NOCOLUMNA="1"/><ATR NOMBREELEMENTO="Marca" NOCOLUMNA="2"/>'
     '</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', 'CAT', 701, 'Importacion del catalogo')
ON CONFLICT DO NOTHING;
-- The customers' import of DEMO from JSON (files CLI@*.json: {"clientes": [{"doc", "nombre", "ciudad"}]}) and
-- the offices' phone update from a text file turned into UPDATE statements (files TEL@*.txt: code;phone).
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 703, 'IMPORTAR', 'Clientes (json)',
     '<PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>1</LineaInicialInformacion>'
     '<TipoArchivo>json</TipoArchivo><TipoProcesoaRealizar>PERSONAS</TipoProcesoaRealizar><PrefijoGeneracion>CLI</PrefijoGeneracion></CONFIG>'
     '<PLANTILLA><NODOS><NODO NOMBREELEMENTO="Cliente" ARRAYROOT="clientes"><ATRIBUTOS>'
     '<ATR NOMBREELEMENTO="Documento" VALOR="doc"/><ATR NOMBREELEMENTO="Nombre" VALOR="nombre"/><ATR NOMBREELEMENTO="Ciudad" VALOR="ciudad"/>'
     '</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO>'),
    ('DEMO', 704, 'IMPORTAR', 'Telefonos de oficinas (query)',
     '<PROCESAMIENTO><CONFIG><TipoEjecucion>COMPLETO</TipoEjecucion><Separador>;</Separador><LineaInicialInformacion>2</LineaInicialInformacion>'
     '<TipoArchivo>query</TipoArchivo><TipoProcesoaRealizar>OFICINAS</TipoProcesoaRealizar><PrefijoGeneracion>TEL</PrefijoGeneracion></CONFIG>'
     '<PLANTILLA><NODOS><NODO KEY="LLAVE_OFCodigo" NOMBREELEMENTO="Oficinas" NOCOLUMNA="N/A"><ATRIBUTOS>'
     '<ATR NOMBREELEMENTO="LLAVE_OFCodigo" NOCOLUMNA="0"/><ATR NOMBREELEMENTO="OFTelefono" NOCOLUMNA="1"/>'
     '</ATRIBUTOS></NODO></NODOS></PLANTILLA></PROCESAMIENTO>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES
    ('DEMO', 'CLI', 703, 'Importacion de clientes'), ('DEMO', 'TEL', 704, 'Actualizacion de telefonos de oficinas')
ON CONFLICT DO NOTHING;
