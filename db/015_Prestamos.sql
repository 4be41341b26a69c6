-- 015_Prestamos: the tables and procedures that only Prestamos uses (the loans, applications,
-- schedules and journal it shares with the other parts are in 009_RenveRex.sql).

-- ===== The loan simulator's configurations per user (RNSimulador, through SQLSIM) =====
-- A user (SU, by e-mail) holds configuration headers (SEC), each with its details (SDC); the
-- procedures answer them as the XML elements and attributes that clsSimObjets deserializes.
CREATE TABLE IF NOT EXISTS "SimUsuarios" (
    "ID"     bigserial PRIMARY KEY,
    "Correo" varchar(200) NOT NULL UNIQUE
);
CREATE TABLE IF NOT EXISTS "ConfiguracionesSim" (
    "ID"              bigserial PRIMARY KEY,
    "ID_usuario"      bigint NOT NULL REFERENCES "SimUsuarios"("ID"),
    "DescripcionConf" varchar(200)
);
CREATE TABLE IF NOT EXISTS "SimDetConfiguraciones" (
    "ID"               bigserial PRIMARY KEY,
    "ID_usuario"       bigint NOT NULL,
    "ID_Configuracion" bigint NOT NULL REFERENCES "ConfiguracionesSim"("ID"),
    "nValor"           numeric(18,4),
    "maxValor"         numeric(18,4),
    "minValor"         numeric(18,4),
    "stepValor"        numeric(18,4),
    "sigla"            varchar(50),
    "nPrec"            bigint,
    "metodologia"      varchar(50),
    "valorCargo"       numeric(18,4),
    "descripcion"      varchar(200),
    "bActivo"          boolean NOT NULL DEFAULT true
);

-- One configuration header with its details, as <SEC ...><SDC .../>...</SEC>.
CREATE OR REPLACE FUNCTION "SimConfiguracionXML"("pID" bigint) RETURNS xml LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "SEC", xmlattributes(c."ID_usuario" AS "ID_usuario", c."ID" AS "ID_Configuracion", c."DescripcionConf" AS "DescripcionConf"),
       (SELECT xmlagg(xmlelement(name "SDC", xmlattributes(d."ID" AS "ID", d."nValor" AS "nValor", d."maxValor" AS "maxValor",
                  d."minValor" AS "minValor", d."stepValor" AS "stepValor", d."sigla" AS "sigla", d."nPrec" AS "nPrec",
                  d."metodologia" AS "metodologia", d."valorCargo" AS "valorCargo", d."descripcion" AS "descripcion",
                  CASE WHEN d."bActivo" THEN 'true' ELSE 'false' END AS "bActivo")) ORDER BY d."ID")
          FROM "SimDetConfiguraciones" d WHERE d."ID_Configuracion" = c."ID"))
FROM "ConfiguracionesSim" c WHERE c."ID" = "pID" $$;

-- Get_SimuladorByUsuario (RNSimulador.GetConfiguracionByCorreo): the user of the e-mail with
-- all its configurations; no row when the e-mail is unknown (the caller then registers it).
CREATE OR REPLACE FUNCTION "Get_SimuladorByUsuario"("iCorreo" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "SU", xmlattributes(u."ID" AS "ID", u."Correo" AS "Correo"),
       (SELECT xmlagg("SimConfiguracionXML"(c."ID") ORDER BY c."ID") FROM "ConfiguracionesSim" c WHERE c."ID_usuario" = u."ID"))::text
FROM "SimUsuarios" u WHERE u."Correo" = "iCorreo" $$;

CREATE OR REPLACE PROCEDURE "Add_SimUsuarios"("iCorreo" varchar) LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(trim("iCorreo"), '') = '' THEN RAISE EXCEPTION 'El correo es obligatorio'; END IF;
    INSERT INTO "SimUsuarios"("Correo") VALUES ("iCorreo") ON CONFLICT ("Correo") DO NOTHING;
END $$;

-- Add_ConfiguracionesSim: the new header, answered as <row ID="..."/>.
CREATE OR REPLACE FUNCTION "Add_ConfiguracionesSim"("iID_usuario" numeric, "iDescripcionConf" varchar) RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE nId bigint;
BEGIN
    INSERT INTO "ConfiguracionesSim"("ID_usuario", "DescripcionConf") VALUES ("iID_usuario", "iDescripcionConf") RETURNING "ID" INTO nId;
    RETURN NEXT xmlelement(name "row", xmlattributes(nId AS "ID"))::text;
END $$;

CREATE OR REPLACE FUNCTION "Add_SimDetConfiguraciones"("iID_usuario" numeric, "iID_Configuracion" numeric, "inValor" numeric,
    "imaxValor" numeric, "iminValor" numeric, "istepValor" numeric, "isigla" varchar, "inPrec" numeric, "imetodologia" varchar,
    "ivalorCargo" numeric, "idescripcion" varchar) RETURNS SETOF text LANGUAGE plpgsql AS $$
DECLARE nId bigint;
BEGIN
    INSERT INTO "SimDetConfiguraciones"("ID_usuario", "ID_Configuracion", "nValor", "maxValor", "minValor", "stepValor", "sigla", "nPrec", "metodologia", "valorCargo", "descripcion")
    VALUES ("iID_usuario", "iID_Configuracion", "inValor", "imaxValor", "iminValor", "istepValor", "isigla", "inPrec", "imetodologia", "ivalorCargo", "idescripcion")
    RETURNING "ID" INTO nId;
    RETURN NEXT xmlelement(name "row", xmlattributes(nId AS "ID"))::text;
END $$;

CREATE OR REPLACE PROCEDURE "Update_ConfiguracionesSim"("iID_usuario" numeric, "iID_Configuracion" numeric, "iDescripcionConf" varchar) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "ConfiguracionesSim" SET "DescripcionConf" = "iDescripcionConf" WHERE "ID" = "iID_Configuracion" AND "ID_usuario" = "iID_usuario";
    IF NOT FOUND THEN RAISE EXCEPTION 'La configuracion % del usuario % no existe', "iID_Configuracion", "iID_usuario"; END IF;
END $$;

CREATE OR REPLACE PROCEDURE "Update_SimDetConfiguraciones"("iID" numeric, "inValor" numeric, "imaxValor" numeric, "iminValor" numeric,
    "istepValor" numeric, "isigla" varchar, "inPrec" numeric, "imetodologia" varchar, "ivalorCargo" numeric, "idescripcion" varchar) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "SimDetConfiguraciones" SET "nValor" = "inValor", "maxValor" = "imaxValor", "minValor" = "iminValor", "stepValor" = "istepValor",
        "sigla" = "isigla", "nPrec" = "inPrec", "metodologia" = "imetodologia", "valorCargo" = "ivalorCargo", "descripcion" = "idescripcion"
    WHERE "ID" = "iID";
    IF NOT FOUND THEN RAISE EXCEPTION 'El detalle de configuracion % no existe', "iID"; END IF;
END $$;

CREATE OR REPLACE FUNCTION "get_config_by_id"("IDCONFIG" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT "SimConfiguracionXML"(c."ID")::text FROM "ConfiguracionesSim" c WHERE c."ID"::text = trim("IDCONFIG") $$;

-- ===== Demo debtors of DEMO's loans (natural persons, read by SP_GETPersona) =====
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Email", "Celular", "TipoPersona") VALUES
    ('DEMO', '1', '1020304050', 'Ana', 'Perez', 'ana.perez@demo.local', '3001234567', 'NATURAL'),
    ('DEMO', '1', '1030405060', 'Carlos', 'Gomez', 'carlos.gomez@demo.local', '3007654321', 'NATURAL')
ON CONFLICT DO NOTHING;
INSERT INTO "PNGeneral" ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos") VALUES
    ('DEMO', '1', '1020304050', 'Ana', 'Perez'),
    ('DEMO', '1', '1030405060', 'Carlos', 'Gomez')
ON CONFLICT DO NOTHING;
