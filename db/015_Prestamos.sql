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

-- ===== The debtor's home dashboards (RNPrestamo.Prestamo_GetHomePrstmsP1 and its kin) =====
-- A person's loans, those whose description, product or number holds @BUSQUEDA (all when empty).
CREATE OR REPLACE FUNCTION "GET_INFOHOMEPRSRTMSP1"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "BUSQUEDA" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PRESTAMO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."Ctivo" AS "Ctivo", p."Descripcion" AS "Descripcion",
       p."Producto" AS "Producto", p."FechaCreacion" AS "FechaCreacion", p."CapitalInicial" AS "CapitalInicial", p."Interes" AS "Interes",
       p."Plazo" AS "Plazo", p."ValorCuotaCorriente" AS "ValorCuota", p."Cpagadas" AS "Cpagadas", p."Cvencidas" AS "Cvencidas",
       p."SaldoCapital" AS "SaldoCapital", t."Estado" AS "Estado", t."SubEstado" AS "SubEstado"))::text
FROM "Prestamos" p LEFT JOIN "TProcesos" t ON t."IDKatios" = p."IdKatios" AND t."IDProceso" = 'TRAMITE' AND t."Ctivo" = p."IdPrestamo"::text
WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3
  AND (coalesce($4, '') = '' OR p."Descripcion" ILIKE '%' || $4 || '%' OR p."Producto" ILIKE '%' || $4 || '%' OR p."IdPrestamo"::text = $4)
ORDER BY p."IdPrestamo" $$;

-- The totals of those loans: how many, the capital lent, the capital owed and the instalments due a month.
CREATE OR REPLACE FUNCTION "GET_SALDOSENCABEZADOSTCI"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "BUSQUEDA" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "SALDOS", xmlattributes(count(*) AS "Prestamos", coalesce(sum(p."CapitalInicial"), 0) AS "CapitalInicial",
       coalesce(sum(p."SaldoCapital"), 0) AS "SaldoCapital", coalesce(sum(p."ValorCuotaCorriente"), 0) AS "ValorCuotas",
       coalesce(sum(p."Cvencidas"), 0) AS "Cvencidas"))::text
FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3
  AND (coalesce($4, '') = '' OR p."Descripcion" ILIKE '%' || $4 || '%' OR p."Producto" ILIKE '%' || $4 || '%' OR p."IdPrestamo"::text = $4) $$;

-- The journal's entries on those loans (their accounts), the newest first.
CREATE OR REPLACE FUNCTION "GET_EVENTOSHOMETCI"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "BUSQUEDA" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "EVENTO", xmlattributes(d."IdDiario" AS "IdDiario", to_char(d."FechaEfectiva", 'YYYY/MM/DD') AS "Fecha", d."IdTrx" AS "IdTrx",
       x."Descripcion" AS "Transaccion", d."Memo" AS "Memo", d."Valor" AS "Valor", d."Cuenta" AS "IdPrestamo"))::text
FROM "Diario" d JOIN "Prestamos" p ON p."IdKatios" = d."IdKatios" AND p."IdPrestamo"::text = d."Cuenta"
LEFT JOIN "TRX" x ON x."IdKatios" = d."IdKatios" AND x."IdTrx" = d."IdTrx"
WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3
  AND (coalesce($4, '') = '' OR p."Descripcion" ILIKE '%' || $4 || '%' OR p."Producto" ILIKE '%' || $4 || '%' OR p."IdPrestamo"::text = $4)
ORDER BY d."IdDiario" DESC $$;

-- ===== The captures of an application edited from the GARRIREX form (RNPrestamo.au_cap_garrirex) =====
-- upd_solidarios: the application's co-debtors (SOLIDARIOS/Row) and, when one is PROPIETARIO, its owner.
CREATE OR REPLACE PROCEDURE "upd_solidarios"("IDKATIOS" varchar, "CTIVO" varchar, "SOLIDARIOS" text, "TDOC" varchar, "NDOC" varchar) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "SolicitudesxFondo" s SET "Solidarios" = $3, "TDoc" = coalesce(nullif($4, ''), s."TDoc"), "NDoc" = coalesce(nullif($5, ''), s."NDoc")
     WHERE s."IdKatios" = $1 AND s."IdSolicitud" = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'La solicitud % no existe', $2; END IF;
END $$;

-- del_cap_garrirex: the application's captures, taken away before they are written again.
CREATE OR REPLACE PROCEDURE "del_cap_garrirex"("IDKATIOS" varchar, "NOPRODUCTO" varchar) LANGUAGE sql AS $$
DELETE FROM "ValoresCapturasDinamicas" WHERE "IdKatios" = $1 AND "NoProducto" = $2 $$;

-- au_captura_dinamica: one capture of the application (a field of a structure's row shares its
-- IdCaptura with the row's other fields), added or given its new value.
CREATE OR REPLACE PROCEDURE "au_captura_dinamica"("IDKATIOS" varchar, "IDCAPTURA" varchar, "NOPRODUCTO" varchar, "DESCRIPCION" varchar, "VALOR" varchar) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "ValoresCapturasDinamicas" v SET "Valor" = $5
     WHERE v."IdKatios" = $1 AND v."NoProducto" = $3 AND v."IdCaptura" = $2 AND v."Descripcion" IS NOT DISTINCT FROM $4;
    IF NOT FOUND THEN
        INSERT INTO "ValoresCapturasDinamicas" ("IdKatios", "NoProducto", "IdCaptura", "Descripcion", "Valor") VALUES ($1, $3, $2, $4, $5);
    END IF;
END $$;

-- ===== Demo debtors of DEMO's loans (natural persons, read by SP_GETPersona) =====
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Email", "Celular", "TipoPersona") VALUES
    ('DEMO', '1', '1020304050', 'Ana', 'Perez', 'ana.perez@demo.local', '3001234567', 'NATURAL'),
    ('DEMO', '1', '1030405060', 'Carlos', 'Gomez', 'carlos.gomez@demo.local', '3007654321', 'NATURAL')
ON CONFLICT DO NOTHING;
INSERT INTO "PNGeneral" ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos") VALUES
    ('DEMO', '1', '80000001', 'Ana', 'Administradora'),  -- the demo user who registers applications (016's)
    ('DEMO', '1', '1020304050', 'Ana', 'Perez'),
    ('DEMO', '1', '1030405060', 'Carlos', 'Gomez')
ON CONFLICT DO NOTHING;
