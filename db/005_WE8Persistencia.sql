-- Master table of companies (SQLSTR) and the demo company. Names are declared quoted, in the case
-- the code writes them: the SQL Server stand-in gives them back in this case.
-- getEmpresaBDat reads BaseDatos, which replaces %BDAT% in SQLSTRK; FRNKatios's constructor then
-- reads the company's row from the company database (here the same database).
CREATE TABLE IF NOT EXISTS "Katios" (
    "IdKatios"     varchar(20)  PRIMARY KEY,
    "Empresa"      varchar(100) NOT NULL,
    "IUEmpresa"    varchar(20),
    "BaseDatos"    varchar(50)  NOT NULL,
    "XMLPreguntas" xml,
    "XMLMascaraDIR" text,           -- WE8Generales RNGeneral.getMascaraDirecciones, FRNKatios' update
    "XMLDocLocal"  text             -- ServGenerales RNGral.getPlantillasHtml: the company's HTML templates
);
-- Lorrinix: the same table under its other name, as the code reads it (IdLorrinix is IdKatios).
CREATE OR REPLACE VIEW "Lorrinix" AS SELECT "IdKatios" AS "IdLorrinix", * FROM "Katios";

INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos", "XMLPreguntas")
VALUES ('DEMO', 'Empresa Demo', '900000001', 'sistema',
        '<RESPUESTA><PREGUNTA Id="1" Texto="Nombre de su primera mascota"/><PREGUNTA Id="2" Texto="Ciudad de nacimiento"/></RESPUESTA>')
ON CONFLICT ("IdKatios") DO NOTHING;
