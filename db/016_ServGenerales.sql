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

-- Notificaciones: the messages queued by RNMensajeria (SP_ADDNotificacion) for a channel (PUSH,
-- MAIL ...) and service, with their recipients, text and attachments, waiting (ESPERA) until sent.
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

-- Tenant-defined tables (RNTablasXEmpresa, the dynamic boards): W9TF_Tablas holds each table of
-- the company, W9TF_Columnas its columns and W9TF_Registros the value of each column of each record.
CREATE TABLE IF NOT EXISTS "W9TF_Tablas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NombreTabla"   varchar(100) NOT NULL,
    "Descripcion"   varchar(200),
    "CodGrupo"      integer DEFAULT 0,
    PRIMARY KEY ("IdKatios", "NombreTabla")
);
CREATE TABLE IF NOT EXISTS "W9TF_Columnas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NombreTabla"   varchar(100) NOT NULL,
    "NombreColumna" varchar(100) NOT NULL,
    "TipoDato"      varchar(30),
    "Orden"         integer DEFAULT 0,
    PRIMARY KEY ("IdKatios", "NombreTabla", "NombreColumna"),
    FOREIGN KEY ("IdKatios", "NombreTabla") REFERENCES "W9TF_Tablas" ON UPDATE CASCADE ON DELETE CASCADE
);
CREATE TABLE IF NOT EXISTS "W9TF_Registros" (
    "IdKatios"      varchar(20)  NOT NULL,
    "NombreTabla"   varchar(100) NOT NULL,
    "NombreColumna" varchar(100) NOT NULL,
    "NoRegistro"    integer      NOT NULL,
    "Valor"         text,
    PRIMARY KEY ("IdKatios", "NombreTabla", "NombreColumna", "NoRegistro"),
    FOREIGN KEY ("IdKatios", "NombreTabla", "NombreColumna") REFERENCES "W9TF_Columnas" ON UPDATE CASCADE ON DELETE CASCADE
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

-- ADMIN_GETUSUARIOSSISTENA: the company's system users with their person's name and profile.
CREATE OR REPLACE FUNCTION "ADMIN_GETUSUARIOSSISTENA"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "USUARIO", xmlattributes(u."TDoc" AS "TDoc", u."NDoc" AS "NDoc", p."Nombres" AS "Nombres", p."Email" AS "Email",
                      u."NomPerfil" AS "NomPerfil", u."Cargo" AS "Cargo", u."Oficina" AS "Oficina", u."Estado" AS "Estado"))
    FROM "UsuariosSistema" u JOIN "Personas" p ON p."IdKatios" = u."IdKatios" AND p."TDoc" = u."TDoc" AND p."NDoc" = u."NDoc"
    WHERE u."IdKatios" = $1 ORDER BY p."Nombres"
$$;

-- ADMIN_PERFILES: the company's profiles with how many users each has.
CREATE OR REPLACE FUNCTION "ADMIN_PERFILES"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "PERFIL", xmlattributes(f."NomPerfil" AS "NomPerfil", f."Nivel" AS "Nivel", f."TipoPerfil" AS "TipoPerfil",
                      f."PaginaHome" AS "PaginaHome",
                      (SELECT count(*) FROM "UsuariosSistema" u WHERE u."IdKatios" = f."IdKatios" AND u."NomPerfil" = f."NomPerfil") AS "Usuarios"))
    FROM "Perfiles" f WHERE f."IdKatios" = $1 ORDER BY f."NomPerfil"
$$;

-- ADMIN_GETSECOPCIONES: the company's options, as the tree's rows.
CREATE OR REPLACE FUNCTION "ADMIN_GETSECOPCIONES"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "SECOPCION", xmlattributes(o."IdSec" AS "IdSec", o."Descripcion" AS "Descripcion", o."Tipo" AS "Tipo",
                      o."IdPadre" AS "IdPadre", o."Aplicacion" AS "Aplicacion", o."Url" AS "Url"))
    FROM "SECOpciones" o WHERE o."IdKatios" = $1 ORDER BY o."Orden", o."IdSec"
$$;

-- ADMIN_PERFILACIONMENU: each profile with the options it has.
CREATE OR REPLACE FUNCTION "ADMIN_PERFILACIONMENU"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "PERFIL", xmlattributes(f."NomPerfil" AS "NomPerfil"),
                      xmlagg(xmlelement(name "OPCION", xmlattributes(o."IdSec" AS "IdSec", o."Descripcion" AS "Descripcion",
                             x."Tipo" AS "Tipo", x."Seleccion" AS "Seleccion", x."JAutorizacion" AS "Autorizacion")) ORDER BY o."Orden", o."IdSec"))
    FROM "Perfiles" f JOIN "SECOpcionesXPerfil" x ON x."IdKatios" = f."IdKatios" AND x."NomPerfil" = f."NomPerfil"
    JOIN "SECOpciones" o ON o."IdKatios" = x."IdKatios" AND o."IdSec" = x."IdSec"
    WHERE f."IdKatios" = $1 GROUP BY f."NomPerfil" ORDER BY f."NomPerfil"
$$;

-- ADMIN_DELETESECOPCIONES: takes away the profile's options before they are given again.
CREATE OR REPLACE PROCEDURE "ADMIN_DELETESECOPCIONES"("IDKATIOS" varchar, "ESFORMA" varchar, "NOMPERFIL" varchar)
LANGUAGE sql AS $$
    DELETE FROM "SECOpcionesXPerfil" WHERE "IdKatios" = "IDKATIOS" AND "NomPerfil" = "NOMPERFIL"
$$;

-- ADMIN_ADDSECOPCIONESXPERFIL: gives the profile one option; an unknown profile or option is refused.
CREATE OR REPLACE PROCEDURE "ADMIN_ADDSECOPCIONESXPERFIL"("IDKATIOS" varchar, "NOMPERFIL" varchar, "IDSEC" varchar,
    "TIPO" varchar, "SELECCION" varchar, "JAUTORIZACION" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Perfiles" WHERE "IdKatios" = "IDKATIOS" AND "NomPerfil" = "NOMPERFIL") THEN
        RAISE EXCEPTION 'El perfil % no existe', "NOMPERFIL";
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "SECOpciones" WHERE "IdKatios" = "IDKATIOS" AND "IdSec" = "IDSEC") THEN
        RAISE EXCEPTION 'La opcion % no existe', "IDSEC";
    END IF;
    INSERT INTO "SECOpcionesXPerfil" ("IdKatios", "NomPerfil", "IdSec", "Tipo", "Seleccion", "JAutorizacion")
    VALUES ("IDKATIOS", "NOMPERFIL", "IDSEC", "TIPO", "SELECCION", "JAUTORIZACION")
    ON CONFLICT ("IdKatios", "NomPerfil", "IdSec") DO UPDATE SET "Tipo" = EXCLUDED."Tipo", "Seleccion" = EXCLUDED."Seleccion",
        "JAutorizacion" = EXCLUDED."JAutorizacion";
END $$;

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

-- W9TF_CRUDTabla: adds (ADD), renames or describes (MOD) or deletes (DEL) a tenant table.
CREATE OR REPLACE PROCEDURE "W9TF_CRUDTabla"("IDKATIOS" varchar, "NOMBRETABLAANT" varchar, "NOMBRETABLANEW" varchar,
    "DESCRIPCIONTABLA" varchar, "CODGRUPO" integer, "Tipo" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF "Tipo" = 'ADD' THEN
        IF EXISTS (SELECT 1 FROM "W9TF_Tablas" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLANEW") THEN
            RAISE EXCEPTION 'La tabla % ya existe', "NOMBRETABLANEW";
        END IF;
        INSERT INTO "W9TF_Tablas" VALUES ("IDKATIOS", "NOMBRETABLANEW", "DESCRIPCIONTABLA", "CODGRUPO");
    ELSIF "Tipo" = 'MOD' THEN
        UPDATE "W9TF_Tablas" SET "NombreTabla" = "NOMBRETABLANEW", "Descripcion" = "DESCRIPCIONTABLA", "CodGrupo" = "CODGRUPO"
        WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLAANT";
    ELSIF "Tipo" = 'DEL' THEN
        DELETE FROM "W9TF_Tablas" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLAANT";
    END IF;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'La tabla % no existe', "NOMBRETABLAANT";
    END IF;
END $$;

-- W9TF_CRUDColumnasTabla: adds, changes or deletes one column of a tenant table.
CREATE OR REPLACE PROCEDURE "W9TF_CRUDColumnasTabla"("IDKATIOS" varchar, "NOMBRETABLA" varchar, "NOMBRECOLUMNAANT" varchar,
    "NombreColumnaNew" varchar, "tipoDato" varchar, "Orden" varchar, "Tipo" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "W9TF_Tablas" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLA") THEN
        RAISE EXCEPTION 'La tabla % no existe', "NOMBRETABLA";
    END IF;
    IF "Tipo" = 'ADD' THEN
        INSERT INTO "W9TF_Columnas" VALUES ("IDKATIOS", "NOMBRETABLA", "NombreColumnaNew", "tipoDato", coalesce(nullif("Orden", ''), '0')::integer);
    ELSIF "Tipo" = 'MOD' THEN
        UPDATE "W9TF_Columnas" SET "NombreColumna" = "NombreColumnaNew", "TipoDato" = "tipoDato", "Orden" = coalesce(nullif($6, ''), '0')::integer
        WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLA" AND "NombreColumna" = "NOMBRECOLUMNAANT";
    ELSIF "Tipo" = 'DEL' THEN
        DELETE FROM "W9TF_Columnas" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLA" AND "NombreColumna" = "NOMBRECOLUMNAANT";
    END IF;
END $$;

-- W9TF_CRUDRegistrosTabla: writes (ADD, MOD) or deletes (DEL) one column's value of one record;
-- a column the table lacks is refused.
CREATE OR REPLACE PROCEDURE "W9TF_CRUDRegistrosTabla"("IDKATIOS" varchar, "NOMBRETABLA" varchar, "NOMBRECOLUMNA" varchar,
    "NOREGISTROR" integer, "tipo" varchar, "tipoDato" varchar DEFAULT NULL, "Valor" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "W9TF_Columnas" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLA" AND "NombreColumna" = "NOMBRECOLUMNA") THEN
        RAISE EXCEPTION 'La columna % no existe en la tabla %', "NOMBRECOLUMNA", "NOMBRETABLA";
    END IF;
    IF "tipo" = 'DEL' THEN
        DELETE FROM "W9TF_Registros" WHERE "IdKatios" = "IDKATIOS" AND "NombreTabla" = "NOMBRETABLA" AND "NoRegistro" = "NOREGISTROR";
    ELSE
        INSERT INTO "W9TF_Registros" VALUES ("IDKATIOS", "NOMBRETABLA", "NOMBRECOLUMNA", "NOREGISTROR", "Valor")
        ON CONFLICT ("IdKatios", "NombreTabla", "NombreColumna", "NoRegistro") DO UPDATE SET "Valor" = EXCLUDED."Valor";
    END IF;
END $$;

-- The tenant tables of the company as the JSON that TablaXEmpresa reads (nombre, descripcion, grupo,
-- totalRegistros, columnas): W9TF_GetTablasGrupo all of them, W9TF_GetTabla one.
CREATE OR REPLACE FUNCTION "W9TF_GetTablasGrupo"("IDKATIOS" varchar, "nombreTabla" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(json_build_object('nombre', t."NombreTabla", 'descripcion', t."Descripcion", 'grupo', t."CodGrupo",
        'totalRegistros', (SELECT coalesce(max(r."NoRegistro"), 0) FROM "W9TF_Registros" r WHERE r."IdKatios" = t."IdKatios" AND r."NombreTabla" = t."NombreTabla"),
        'columnas', (SELECT json_agg(json_build_object('nombre', c."NombreColumna", 'orden', c."Orden", 'tipoDato', c."TipoDato") ORDER BY c."Orden")
                     FROM "W9TF_Columnas" c WHERE c."IdKatios" = t."IdKatios" AND c."NombreTabla" = t."NombreTabla"))
        ORDER BY t."NombreTabla")::text
    FROM "W9TF_Tablas" t WHERE t."IdKatios" = $1 AND ($2 IS NULL OR t."NombreTabla" = $2)
    HAVING count(*) > 0
$$;
CREATE OR REPLACE FUNCTION "W9TF_GetTabla"("IDKATIOS" varchar, "nombreTabla" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT * FROM "W9TF_GetTablasGrupo"($1, $2)
$$;

-- SP_GetJRegistrosTabla: the records of a tenant table, one JSON object each with its NoRegistro.
CREATE OR REPLACE FUNCTION "SP_GetJRegistrosTabla"("IDKATIOS" varchar, "NOMBRETABLA" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(r ORDER BY (r->>'NoRegistro')::integer)::text
    FROM (SELECT jsonb_object_agg(x."NombreColumna", x."Valor") || jsonb_build_object('NoRegistro', x."NoRegistro") AS r
          FROM "W9TF_Registros" x WHERE x."IdKatios" = $1 AND x."NombreTabla" = $2 GROUP BY x."NoRegistro") s
    HAVING count(*) > 0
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

-- System users of DEMO (password Demo.1234, stored as its digest; the second one inactive).
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Email", "PERCLVENC", "IdKey") VALUES
    ('DEMO', '1', '80000001', 'Ana Administradora', 'ana@demo.local', "fnDigestoClave"('Demo.1234'), 'TKN-DEMO-80000001'),
    ('DEMO', '1', '80000002', 'Luis Asesor', 'luis@demo.local', "fnDigestoClave"('Demo.1234'), NULL)
ON CONFLICT DO NOTHING;
INSERT INTO "UsuariosSistema" ("IdKatios", "TDoc", "NDoc", "NomPerfil", "Oficina", "Cargo", "Estado", "PerCausales") VALUES
    ('DEMO', '1', '80000001', 'ADMINISTRADOR', 1, 'Gerente', 1, '1,2,3'),
    ('DEMO', '1', '80000002', 'ASESOR', 1, 'Asesor', 0, '1')
ON CONFLICT DO NOTHING;

INSERT INTO "SECOpciones" ("IdKatios", "IdSec", "Descripcion", "Tipo", "IdPadre", "Aplicacion", "Url", "Orden") VALUES
    ('DEMO', '100', 'Clientes', 'MENU', NULL, 'WEB', '/clientes', 1),
    ('DEMO', '110', 'Nuevo cliente', 'BOTON', '100', 'WEB', NULL, 2),
    ('DEMO', '200', 'Prestamos', 'MENU', NULL, 'WEB', '/prestamos', 3)
ON CONFLICT DO NOTHING;
INSERT INTO "SECOpcionesXPerfil" ("IdKatios", "NomPerfil", "IdSec", "Tipo", "Seleccion") VALUES
    ('DEMO', 'ADMINISTRADOR', '100', 'MENU', '1'),
    ('DEMO', 'ADMINISTRADOR', '200', 'MENU', '1')
ON CONFLICT DO NOTHING;
INSERT INTO "W9TF_Tablas" VALUES ('DEMO', 'SUCURSALES', 'Sucursales de la empresa', 1) ON CONFLICT DO NOTHING;
INSERT INTO "W9TF_Columnas" VALUES ('DEMO', 'SUCURSALES', 'Nombre', 'varchar', 1), ('DEMO', 'SUCURSALES', 'Apertura', 'date', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "W9TF_Registros" VALUES ('DEMO', 'SUCURSALES', 'Nombre', 1, 'Centro'), ('DEMO', 'SUCURSALES', 'Apertura', 1, '20200115'),
    ('DEMO', 'SUCURSALES', 'Nombre', 2, 'Norte'), ('DEMO', 'SUCURSALES', 'Apertura', 2, '20220301')
ON CONFLICT DO NOTHING;
