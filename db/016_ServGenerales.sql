-- W9_GETXMLPREGUNTAS / W9_SETXMLPREGUNTAS (callers: ServGenerales RNGral.getXmlPreguntas and
-- setXmlPreguntas, through GSQL.sql_EjecutaSPQuery): the company's security questions, kept as
-- XML on its Katios row. GET returns them in the xml output parameter @respuesta.
CREATE OR REPLACE PROCEDURE "W9_GETXMLPREGUNTAS"("IDKATIOS" varchar, INOUT "respuesta" xml DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT k."XMLPreguntas" INTO "respuesta" FROM "Katios" k WHERE k."IdKatios" = "IDKATIOS";
END $$;

CREATE OR REPLACE PROCEDURE "W9_SETXMLPREGUNTAS"("IDKATIOS" varchar, "XMLPREGUNTAS" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "Katios" SET "XMLPreguntas" = "XMLPREGUNTAS"::xml WHERE "IdKatios" = "IDKATIOS";
    IF NOT FOUND THEN
        RAISE EXCEPTION 'La empresa % no existe', "IDKATIOS";
    END IF;
END $$;

-- ===== Tables of ServGenerales (servgen) =====
-- ConfigFinanciera: the company's financial configuration (W9_GETCONFIGFINANCIERA); MARGENA,
-- ADCN and CARGOS are JSON documents that RNGral.getConfigFinanciera parses.
CREATE TABLE IF NOT EXISTS "ConfigFinanciera" (
    "IdKatios"      varchar(20) PRIMARY KEY,
    "TasaMaxima"    numeric(9,4),
    "PlazoMaximo"   integer,
    "MARGENA"       text,
    "ADCN"          text,
    "CARGOS"        text
);

-- CrudEntidades: the form definitions of the dynamic CRUD screens (sf_getCrudByEntidad): the JSON
-- schema, its UI schema and the record the form starts with.
CREATE TABLE IF NOT EXISTS "CrudEntidades" (
    "IdKatios"      varchar(20) NOT NULL,
    "IdEntidad"     varchar(50) NOT NULL,
    "Descripcion"   varchar(200),
    "Esquema"       jsonb NOT NULL,
    "UiEsquema"     jsonb NOT NULL,
    "Registro"      jsonb NOT NULL,
    PRIMARY KEY ("IdKatios", "IdEntidad")
);

-- RepSPXReportes: the procedures that reports and the generic gateway run, with the connection
-- string of another database where one is given (RNGral.getCadenaXStored).
CREATE TABLE IF NOT EXISTS "RepSPXReportes" (
    "IdKatios"         varchar(20)  NOT NULL,
    "SP"               varchar(100) NOT NULL,
    "Descripcion"      varchar(200),
    "StringConnection" varchar(500),
    PRIMARY KEY ("IdKatios", "SP")
);

-- PeticionesGenericas: the generic gateway's requests while they run (bloquearPeticion), so that
-- the same request from the same address is not run twice at once (validarPeticion).
CREATE TABLE IF NOT EXISTS "PeticionesGenericas" (
    "Id"         serial PRIMARY KEY,
    "IdKatios"   varchar(20)  NOT NULL,
    "SP"         varchar(200) NOT NULL,
    "IP"         varchar(60),
    "Atributos"  text,
    "Fecha"      timestamp DEFAULT now()
);

-- ===== Procedures of ServGenerales (servgen) =====
-- W9_GETCONFIGFINANCIERA: the company's financial configuration as a JSON array of one object.
CREATE OR REPLACE FUNCTION "W9_GETCONFIGFINANCIERA"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(c)::text FROM "ConfigFinanciera" c WHERE c."IdKatios" = $1 HAVING count(*) > 0
$$;

-- sf_getCrudByEntidad: one form definition as {idEntidad, descripcion, esquema, uiEsquema, registro}.
CREATE OR REPLACE FUNCTION "sf_getCrudByEntidad"("idLorrinix" varchar, "idEntidad" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_build_object('idEntidad', c."IdEntidad", 'descripcion', c."Descripcion", 'esquema', c."Esquema",
                             'uiEsquema', c."UiEsquema", 'registro', c."Registro")::text
    FROM "CrudEntidades" c WHERE c."IdKatios" = $1 AND c."IdEntidad" = $2
$$;

-- SP_GETCAUSALESCHECK: every reason code of the company, Chequeado where it is marked on the
-- consecutive CTIVO, with its observation.
CREATE OR REPLACE FUNCTION "SP_GETCAUSALESCHECK"("IDKATIOS" varchar, "CTIVO" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "CAUSALES", xmlattributes(c."CNo" AS "NoCausal", c."Descripcion" AS "Descripcion",
                      CASE WHEN x."CNo" IS NULL THEN 'false' ELSE 'true' END AS "Chequeado",
                      x."CPObservacion" AS "Observaciones", x."CPEstado" AS "Estado", $2 AS "ctivo"))
    FROM "Causales" c
    LEFT JOIN "CausalesXProceso" x ON x."IdKatios" = c."IdKatios" AND x."CNo" = c."CNo" AND x."Ctivo" = $2
    WHERE c."IdKatios" = $1 ORDER BY c."CNo"
$$;

-- SP_GetCausalesXCtivo: the reason codes marked on the consecutive, among the permitted ones, as a
-- JSON array (DetalleCausales as a JSON text, Acciones as {"Acciones": [...]}).
CREATE OR REPLACE FUNCTION "SP_GetCausalesXCtivo"("IdKatios" varchar, "Ctivo" varchar, "PerCausales" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(json_build_object('NoCausal', c."CNo", 'Descripcion', c."Descripcion", 'Observaciones', x."CPObservacion",
                    'Estado', x."CPEstado", 'NivelEstado', x."CPNivelEstado", 'IdProceso', x."IdProceso",
                    'TDocCreo', x."TDoc", 'NDocCreo', x."NDoc", 'FechaC', x."FechaC",
                    'DetalleCausales', CASE WHEN coalesce(x."CPDetalle", '') = '' THEN NULL
                                            ELSE json_build_array(json_build_object('Detalle', x."CPDetalle"))::text END,
                    'Acciones', NULL) ORDER BY c."CNo")::text
    FROM "CausalesXProceso" x JOIN "Causales" c ON c."IdKatios" = x."IdKatios" AND c."CNo" = x."CNo"
    WHERE x."IdKatios" = $1 AND x."Ctivo" = $2
      AND (coalesce($3, '') = '' OR c."CNo"::text = ANY (string_to_array(replace($3, ' ', ''), ',')))
    HAVING count(*) > 0
$$;

-- GEN_AUCAUSALESXPROCESO: marks (adds or updates) one reason code on a consecutive; an unknown
-- reason code is refused.
CREATE OR REPLACE PROCEDURE "GEN_AUCAUSALESXPROCESO"("IDKATIOS" varchar, "CNO" varchar, "CTIVO" varchar,
    "CPOBSERVACION" varchar DEFAULT NULL, "CPDETALLE" varchar DEFAULT NULL, "CPESTADO" varchar DEFAULT NULL,
    "CPNIVELESTADO" integer DEFAULT NULL, "TDOC" varchar DEFAULT NULL, "NDOC" varchar DEFAULT NULL,
    "IDPROCESO" varchar DEFAULT NULL, "CREARDETALLE" boolean DEFAULT false)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Causales" WHERE "IdKatios" = "IDKATIOS" AND "CNo"::text = "CNO") THEN
        RAISE EXCEPTION 'La causal % no existe', "CNO";
    END IF;
    INSERT INTO "CausalesXProceso" AS x ("IdKatios", "CNo", "Ctivo", "CPObservacion", "CPDetalle", "CPEstado", "CPNivelEstado", "TDoc", "NDoc", "IdProceso")
    VALUES ("IDKATIOS", "CNO"::integer, "CTIVO", "CPOBSERVACION", "CPDETALLE", "CPESTADO", "CPNIVELESTADO", "TDOC", "NDOC", "IDPROCESO")
    ON CONFLICT ("IdKatios", "CNo", "Ctivo") DO UPDATE SET "CPObservacion" = EXCLUDED."CPObservacion",
        "CPDetalle" = EXCLUDED."CPDetalle", "CPEstado" = EXCLUDED."CPEstado", "CPNivelEstado" = EXCLUDED."CPNivelEstado",
        "IdProceso" = EXCLUDED."IdProceso", "FechaA" = now();
END $$;

-- validarPeticion: RESPUESTA/SP names the request when the same one (procedure, address and
-- attributes) is still running.
CREATE OR REPLACE FUNCTION "validarPeticion"("IDKATIOS" varchar, "STORED" varchar, "IP" varchar, "ATRIBUTOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "SP", p."SP") FROM "PeticionesGenericas" p
        WHERE p."IdKatios" = $1 AND p."SP" = $2 AND p."IP" = $3 AND p."Atributos" = $4 LIMIT 1))
$$;

-- bloquearPeticion: records the running request and answers its id; desbloquearPeticion ends it.
CREATE OR REPLACE FUNCTION "bloquearPeticion"("IDKATIOS" varchar, "STORED" varchar, "IP" varchar, "ATRIBUTOS" varchar)
RETURNS integer LANGUAGE sql AS $$
    INSERT INTO "PeticionesGenericas" ("IdKatios", "SP", "IP", "Atributos") VALUES ($1, $2, $3, $4) RETURNING "Id"
$$;

CREATE OR REPLACE PROCEDURE "desbloquearPeticion"("IDKATIOS" varchar, "ID" integer, "CADENA" varchar DEFAULT '')
LANGUAGE sql AS $$
    DELETE FROM "PeticionesGenericas" WHERE "IdKatios" = "IDKATIOS" AND "Id" = "ID"
$$;

-- ===== Demo rows of ServGenerales (servgen) =====
INSERT INTO "ConfigFinanciera" ("IdKatios", "TasaMaxima", "PlazoMaximo", "MARGENA", "ADCN", "CARGOS") VALUES
    ('DEMO', 2.1, 48, '{"Minimo": 0.5, "Maximo": 1.5}', '{"Seguro": 0.12, "Aval": 3}', '{"Estudio": 25000, "Cobranza": 0.05}')
ON CONFLICT DO NOTHING;
INSERT INTO "CrudEntidades" ("IdKatios", "IdEntidad", "Descripcion", "Esquema", "UiEsquema", "Registro") VALUES
    ('DEMO', 'OFICINAS', 'Oficinas',
     '{"type": "object", "required": ["Nombre"], "properties": {"Nombre": {"type": "string"}, "Ciudad": {"type": "string"}}}',
     '{"Nombre": {"ui:autofocus": true}}', '{"Nombre": "", "Ciudad": "Bogota"}')
ON CONFLICT DO NOTHING;
