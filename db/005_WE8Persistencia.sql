-- Master table of companies (SQLSTR) and the demo company. Names are declared quoted, in the case
-- the code writes them: the SQL Server stand-in gives them back in this case.
-- getEmpresaBDat reads BaseDatos, which replaces %BDAT% in SQLSTRK; FRNKatios's constructor then
-- reads the company's row from the company database (here the same database).
-- Katios and Lorrinix are one company id under two names, and the code writes a
-- table's company column under either name. A table whose callers use both names has both
-- columns; this row trigger keeps them equal, and the event trigger after it puts the row trigger
-- on every table created with both columns (whatever their case), in this file and the later ones.
CREATE OR REPLACE FUNCTION katios_lorrinix() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    r jsonb := to_jsonb(NEW);
    v text := COALESCE(r ->> TG_ARGV[0], r ->> TG_ARGV[1]);
BEGIN
    RETURN jsonb_populate_record(NEW, jsonb_build_object(TG_ARGV[0], v, TG_ARGV[1], v));
END $$;

CREATE OR REPLACE FUNCTION katios_lorrinix_tabla() RETURNS event_trigger LANGUAGE plpgsql AS $$
DECLARE
    t regclass;
    k name;
    l name;
BEGIN
    FOR t IN SELECT objid::regclass FROM pg_event_trigger_ddl_commands() WHERE object_type = 'table' LOOP
        SELECT attname INTO k FROM pg_attribute WHERE attrelid = t AND lower(attname) = 'idkatios' AND NOT attisdropped;
        SELECT attname INTO l FROM pg_attribute WHERE attrelid = t AND lower(attname) = 'idlorrinix' AND NOT attisdropped;
        IF k IS NOT NULL AND l IS NOT NULL THEN
            EXECUTE format('CREATE OR REPLACE TRIGGER katios_lorrinix BEFORE INSERT OR UPDATE ON %s FOR EACH ROW EXECUTE FUNCTION katios_lorrinix(%L, %L)', t, k, l);
        END IF;
    END LOOP;
END $$;

DROP EVENT TRIGGER IF EXISTS katios_lorrinix;
CREATE EVENT TRIGGER katios_lorrinix ON ddl_command_end WHEN TAG IN ('CREATE TABLE')
    EXECUTE FUNCTION katios_lorrinix_tabla();
-- The tables of the files loaded before this one (002, 003) get the row trigger here.
DO $$
DECLARE t regclass; k name; l name;
BEGIN
    FOR t, k, l IN SELECT a.attrelid::regclass, a.attname, b.attname FROM pg_attribute a
            JOIN pg_attribute b ON b.attrelid = a.attrelid JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
            WHERE n.nspname = 'public' AND c.relkind = 'r' AND lower(a.attname) = 'idkatios' AND lower(b.attname) = 'idlorrinix'
              AND NOT a.attisdropped AND NOT b.attisdropped LOOP
        EXECUTE format('CREATE OR REPLACE TRIGGER katios_lorrinix BEFORE INSERT OR UPDATE ON %s FOR EACH ROW EXECUTE FUNCTION katios_lorrinix(%L, %L)', t, k, l);
    END LOOP;
END $$;

CREATE TABLE IF NOT EXISTS "Katios" (
    "IdKatios"     varchar(20)  PRIMARY KEY,
    "Empresa"      varchar(100) NOT NULL,
    "IUEmpresa"    varchar(20),
    "BaseDatos"    varchar(50)  NOT NULL,
    "XMLPreguntas" xml,
    "XMLMascaraDIR" text,           -- WE8Generales RNGeneral.getMascaraDirecciones, FRNKatios' update
    "XMLDocLocal"  text,            -- ServGenerales RNGral.getPlantillasHtml: the company's HTML templates
    "IURepresentante" varchar(30),  -- RenveRex SP_GETConfiguracionV2: the legal representative
    "XMLConfigPagos" text,          -- RenveRex SP_GETConfiguracionV2: the payment settings (CONFIG CODIGO/VALOR)
    "AjusteValor"  varchar(30),     -- RenveRex FRNKatios.getConfiguracionAjusteValor: the instalment's rounding
    "TipoCalculo"  varchar(30),     -- RenveRex FRNKatios.getConfiguracionCalculoFinanciero: the interest calculation
    "Dias360"      varchar(10),     -- RenveRex FRNKatios.getConfiguracionDias360: days counted on a 360-day year
    "VExcedente"   varchar(10),     -- RenveRex FRNKatios.getConfiguracionExcedente: whether a payment's excess is kept
    "CargueTipoCuota" varchar(30),  -- RenveRex ABCuotas.pagarC (getConfiguracionCargueTipoCuota): the instalment type
    "ConfExtracto" text,            -- RenveRex FRNKatios.extracto_getConfig: the statement's layout
    "CtaPCurso"    varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "CtaCRCurso"   varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "CtaERecibidos" varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "IncluirCtasCerradas" varchar(10), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Aproximacion" integer,     -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "CtaEPagados"  varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Recibir"      varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Tipo"         varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Ctivo"        numeric(18,0),-- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "IUAdministrativo" varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "IdTrxPCuota"  varchar(20), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "FLiqParcial"  varchar(10), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "SuperUsuario" varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "DiasAtras"    integer,     -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "XMLCarpetas"  text,        -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "XMLControlTiempo" text,        -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "ModeloVenta"  varchar(10), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "TDocIUEmpresa" varchar(30), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "ContratoXTercero" varchar(10), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Aportes"      varchar(10), -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
    "Menu"         text         -- RenveRex NExportarA.migrarCrearKatiosBDOrigen: copied to a new company
);
-- Lorrinix: the same table under its other name, as the code reads it (IdLorrinix is IdKatios).
CREATE OR REPLACE VIEW "Lorrinix" AS SELECT "IdKatios" AS "IdLorrinix", * FROM "Katios";

INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos", "XMLPreguntas")
VALUES ('DEMO', 'Empresa Demo', '900000001', 'sistema',
        '<RESPUESTA><PREGUNTA Id="1" Texto="Nombre de su primera mascota"/><PREGUNTA Id="2" Texto="Ciudad de nacimiento"/></RESPUESTA>')
ON CONFLICT ("IdKatios") DO NOTHING;
