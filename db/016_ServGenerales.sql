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

-- TasksSchedule: the company's scheduled tasks (RNGral.CRUD_TAREAS, getTasksSchedule): the service
-- and template each runs, at what hour, and the process of its last run.
CREATE TABLE IF NOT EXISTS "TasksSchedule" (
    "Id"              serial PRIMARY KEY,
    "IdLorrinix"      varchar(20)  NOT NULL,
    "NombreTarea"     varchar(100) NOT NULL,
    "Servicio"        varchar(200),
    "CodPlantilla"    varchar(50),
    "TipoProceso"     varchar(50),
    "Estado"          integer      DEFAULT 1,
    "HoraEjecucion"   varchar(10),
    "ConfEntrada"     text,
    "ConfSalida"      text,
    "IDPROCESO"       varchar(50),
    "UltimaEjecucion" timestamp
);

-- The BI reports of the company (RNReporteBI): NotificacionXKatios holds each report (its template
-- RPTemplate.IdRep, the procedure that gives its data and the parameters it asks, XMLAtributo),
-- ReportesAdic its extra attributes (SECProcesosExpXPerfil, db/009_RenveRex.sql, the profiles that may run it).
CREATE TABLE IF NOT EXISTS "NotificacionXKatios" (
    "IdKatios"        varchar(20)  NOT NULL,
    "IdNotificacion"  bigint       NOT NULL,
    "IdRep"           varchar(50)  NOT NULL,
    "Tipo"            varchar(20)  DEFAULT 'BI',
    "Nombre"          varchar(100) NOT NULL,
    "Descripcion"     varchar(200),
    "StoredName"      varchar(100) NOT NULL,
    "XMLAtributo"     text,
    PRIMARY KEY ("IdKatios", "IdNotificacion")
);
CREATE TABLE IF NOT EXISTS "ReportesAdic" (
    "IdKatios"        varchar(20)  NOT NULL,
    "IdNotificacion"  bigint       NOT NULL,
    "IdRep"           varchar(50)  NOT NULL,
    "Atributo"        varchar(100) NOT NULL,
    "Valor"           varchar(500),
    PRIMARY KEY ("IdKatios", "IdNotificacion", "Atributo")
);

-- The catalogue portal (RNTCI): the extra data each catalogue asks (InfoAdicionalxCatalogo); the
-- catalogues each sales agent sells and the agent's values of it are in db/014_Personas.sql.
CREATE TABLE IF NOT EXISTS "InfoAdicionalxCatalogo" (
    "IDKATIOS"      varchar(20)  NOT NULL,
    "IDCATALOGO"    varchar(20)  NOT NULL,
    "IDADICIONAL"   integer      NOT NULL,
    "CONCEPTO"      varchar(100) NOT NULL,
    PRIMARY KEY ("IDKATIOS", "IDCATALOGO", "IDADICIONAL")
);
-- LorrinixConfiguracion: KatiosConfiguracion (db/014_Personas.sql) under the name the schools' portal reads.
CREATE OR REPLACE VIEW "LorrinixConfiguracion" AS SELECT "IdKatios" AS "IdLorrinix", * FROM "KatiosConfiguracion";
-- CtivosXFondo: the kinds of counter of the company (BPM auCtivoXFondo): name, value, prefix and kind.
CREATE TABLE IF NOT EXISTS "CtivosXFondo" (
    "IdKatios"    varchar(20)  NOT NULL,
    "CodCtivo"    integer      NOT NULL,
    "Nombre"      varchar(100),
    "Valor"       varchar(30),
    "Sigla"       varchar(20),
    "Tipo"        varchar(30),
    PRIMARY KEY ("IdKatios", "CodCtivo")
);
-- OBVANEX_TEMASPQRS: the topics a PQR may be about (Tipo PQR) and the company's frequent questions
-- with their answers (Tipo FAQ), as the new-PQR screen reads them (OBVANEX_GETCONFIGPQRS).
CREATE TABLE IF NOT EXISTS "OBVANEX_TEMASPQRS" (
    "IdKatios"    varchar(20)  NOT NULL,
    "IdTema"      varchar(20)  NOT NULL,
    "Tipo"        varchar(10)  NOT NULL DEFAULT 'PQR',
    "Descripcion" varchar(200) NOT NULL,
    "Respuesta"   text,
    "Orden"       integer      DEFAULT 0,
    PRIMARY KEY ("IdKatios", "IdTema")
);

-- RefsConfXProceso: the payment (PAGO) and shipping (ENVIO) forms an activity of a process offers.
CREATE TABLE IF NOT EXISTS "RefsConfXProceso" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdProceso"     varchar(50)  NOT NULL,
    "Actividad"     varchar(20)  NOT NULL,
    "SubEstado"     varchar(50)  NOT NULL,
    "IDActividad"   numeric(18,0) NOT NULL,
    PRIMARY KEY ("IdKatios", "IdProceso", "Actividad", "SubEstado", "IDActividad")
);

-- DiccionarioIdioma: the company's screen texts by language (RNGral.getDiccionarioIdioma).
CREATE TABLE IF NOT EXISTS "DiccionarioIdioma" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Idioma"        varchar(5)   NOT NULL,
    "Clave"         varchar(100) NOT NULL,
    "Texto"         varchar(500) NOT NULL,
    PRIMARY KEY ("IdKatios", "Idioma", "Clave")
);

-- The credit policies of the origination engine (RNGral.CRUDPoliticasMotorFabrica, getPoliticas): a
-- policy's heading, its conditions (a concept compared by an operation with a value) and the values
-- of a condition that lists them; MP_OpcionesPoliticas holds the concepts a condition may use, with
-- the operations allowed on each (getOpcionesMotorFabrica).
CREATE TABLE IF NOT EXISTS "MP_Politicas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdPolitica"    varchar(20)  NOT NULL,
    "Descripcion"   varchar(200),
    "Valor"         varchar(200),
    PRIMARY KEY ("IdKatios", "IdPolitica")
);
CREATE TABLE IF NOT EXISTS "MP_PoliticasDetalle" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdPolitica"    varchar(20)  NOT NULL,
    "IdCondicion"   varchar(20)  NOT NULL,
    "Concepto"      varchar(50)  NOT NULL,
    "Descripcion"   varchar(200),
    "Operacion"     varchar(20),
    "Valor"         varchar(200),
    PRIMARY KEY ("IdKatios", "IdPolitica", "IdCondicion")
);
CREATE TABLE IF NOT EXISTS "MP_PoliticasValores" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdPolitica"    varchar(20)  NOT NULL,
    "IdCondicion"   varchar(20)  NOT NULL,
    "Valor"         varchar(200) NOT NULL,
    PRIMARY KEY ("IdKatios", "IdPolitica", "IdCondicion", "Valor")
);
CREATE TABLE IF NOT EXISTS "MP_OpcionesPoliticas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Concepto"      varchar(50)  NOT NULL,
    "Descripcion"   varchar(200),
    "Operaciones"   varchar(100),
    PRIMARY KEY ("IdKatios", "Concepto")
);

-- W9TF_ReglasAsignacion: how the processes of a product are handed to users (RNGral.asignarUsuarioAProceso):
-- a JSON rule, {"nombre": "SECUENCIA", "index": the next one, "orden": ["TDoc-NDoc", ...]}.
CREATE TABLE IF NOT EXISTS "W9TF_ReglasAsignacion" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdProducto"    varchar(50)  NOT NULL,
    "Regla"         text         NOT NULL,
    PRIMARY KEY ("IdKatios", "IdProducto")
);

-- ControlesBusqueda: the values a search control of the company's screens offers (getControlBusqueda).
CREATE TABLE IF NOT EXISTS "ControlesBusqueda" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdControl"     varchar(50)  NOT NULL,
    "Valor"         varchar(100) NOT NULL,
    "Descripcion"   varchar(200),
    PRIMARY KEY ("IdKatios", "IdControl", "Valor")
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

-- ----- Tenant configuration and reference data (servgen) -----
-- TFM_GETPARAMETROS (RNGral.getParametros, WE8Generales TblParametros.getParametrosV2): the parameter rows of the group, of the
-- company APLICACION (the company itself, or TECFINANZAS for the application's own), as a JSON array. RNGral sends no
-- APLICACION (its company is OBRILIO for the application's own) and reads one XML document: RESPUESTA with TBLParametros rows.
CREATE OR REPLACE FUNCTION "TFM_GETPARAMETROS"("IDKATIOS" varchar, "GRUPO" varchar, "APLICACION" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(json_build_object('Grupo', p."Grupo", 'Nivel', p."Nivel", 'Descripcion', p."Descripcion", 'Valor', p."Valor")
                    ORDER BY p."Descripcion")::text
    FROM "TBLParametros" p WHERE $3 IS NOT NULL AND p."IdKatios" = coalesce(nullif($3, ''), $1) AND p."Grupo" = $2
    HAVING count(*) > 0
    UNION ALL
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "TBLParametros", xmlattributes(p."Grupo" AS "Grupo", p."Nivel" AS "Nivel",
                      p."Descripcion" AS "Descripcion", p."Valor" AS "Valor")) ORDER BY p."Descripcion"))::text
    FROM "TBLParametros" p WHERE $3 IS NULL AND p."IdKatios" = $1 AND p."Grupo" = $2
    HAVING $3 IS NULL
$$;

-- TFM_getControlBusqueda: the values of a search control that hold the text searched (all without
-- one), as a JSON array; an unknown control is refused.
CREATE OR REPLACE FUNCTION "TFM_getControlBusqueda"("IDKATIOS" varchar, "IDCONTROL" varchar, "VALORBUSCADO" varchar DEFAULT NULL)
RETURNS SETOF text LANGUAGE plpgsql STABLE AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "ControlesBusqueda" c WHERE c."IdKatios" = $1 AND c."IdControl" = $2) THEN
        RAISE EXCEPTION 'El control de busqueda % no existe', $2;
    END IF;
    RETURN QUERY SELECT json_agg(json_build_object('Valor', c."Valor", 'Descripcion', c."Descripcion") ORDER BY c."Descripcion")::text
    FROM "ControlesBusqueda" c WHERE c."IdKatios" = $1 AND c."IdControl" = $2
      AND (coalesce($3, '') = '' OR c."Valor" ILIKE '%' || $3 || '%' OR c."Descripcion" ILIKE '%' || $3 || '%')
    HAVING count(*) > 0;
END $$;

-- sf_GETVALIDACIONES (RNGral.getProcValidacion): the state changes of the company's processes that
-- run validations (TMatrizProceso.TMPValidaciones), as a JSON array.
CREATE OR REPLACE FUNCTION "sf_GETVALIDACIONES"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdProceso', m."IDProceso", 'EstOrigen', m."EstOrigen", 'SubEstadoOri', m."SubEstadoOri",
                    'EstDestino', m."EstDestino", 'SubEstadoDes', m."SubEstadoDes", 'Accion', m."Accion", 'Validaciones', m."TMPValidaciones")
                    ORDER BY m."IDProceso", m."EstOrigen", m."SubEstadoOri", m."EstDestino")::text
    FROM "TMatrizProceso" m WHERE m."IDKatios" = $1 AND coalesce(m."TMPValidaciones", '') <> ''
    HAVING count(*) > 0
$$;

-- ADMIN_GETDICCIONARIODINAMICO: the company's dynamic captures by kind, with their structure.
CREATE OR REPLACE FUNCTION "ADMIN_GETDICCIONARIODINAMICO"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DINAMICA", xmlattributes(c."CDCodigo" AS "IdDinamica", c."CDNombre" AS "Nombre", c."Tipo" AS "Tipo",
                      c."CDGrupos" AS "Grupo", c."ESCodigo" AS "Estructura", e."ESNombre" AS "NombreEstructura"))
    FROM "CaptDinamicasXFondo" c LEFT JOIN "EstructuraXCapturas" e ON e."ESCodigo" = c."ESCodigo"
    WHERE c."IdKatios" = $1 ORDER BY c."Tipo", c."Orden", c."CDCodigo"
$$;

-- ADMIN_ADDSECOPCIONES (RNGral.CRUD_SecOpcionesMenu): an option of the menu tree kept (again) under
-- its code, the five categories of two digits; its parent is the code with its last category in
-- use set to 00, the application the element it is of, its URL the value.
CREATE OR REPLACE PROCEDURE "ADMIN_ADDSECOPCIONES"("IDKATIOS" varchar, "IDELEMENTO" varchar, "DESCRIPCION" varchar, "VALOR" varchar,
    "CATEGORIA1" varchar, "CATEGORIA2" varchar, "CATEGORIA3" varchar, "CATEGORIA4" varchar, "CATEGORIA5" varchar, "ICONO" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
DECLARE c varchar[] := ARRAY[$5, $6, $7, $8, $9]; n integer := 0;
BEGIN
    FOR i IN 1..5 LOOP IF c[i] <> '00' THEN n := i; END IF; END LOOP;
    INSERT INTO "SECOpciones" AS o ("IdKatios", "IdSec", "Descripcion", "Tipo", "IdPadre", "Aplicacion", "Url", "Orden")
    VALUES ($1, array_to_string(c, ''), $3, 'MENU', CASE WHEN n > 1 THEN array_to_string(c[1:n-1], '') || repeat('00', 6 - n) END, $2, $4,
            (SELECT count(*) + 1 FROM "SECOpciones" x WHERE x."IdKatios" = $1))
    ON CONFLICT ("IdKatios", "IdSec") DO UPDATE SET "Descripcion" = EXCLUDED."Descripcion", "IdPadre" = EXCLUDED."IdPadre",
        "Aplicacion" = EXCLUDED."Aplicacion", "Url" = EXCLUDED."Url";
END $$;

-- GRL_GETINFOLOCATION (RNGral.GRL_GETINFOLOCATION): the country's departments with their municipalities.
CREATE OR REPLACE FUNCTION "GRL_GETINFOLOCATION"()
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DEPARTAMENTO", xmlattributes(d."Pais" AS "Pais", d."CodDepartamento" AS "Codigo", d."Departamento" AS "Nombre"),
                      xmlagg(xmlelement(name "MUNICIPIO", xmlattributes(d."CodMunicipio" AS "Codigo", d."Municipio" AS "Nombre")) ORDER BY d."Municipio"))
    FROM "CodigosDane" d GROUP BY d."Pais", d."CodDepartamento", d."Departamento" ORDER BY d."Pais", d."Departamento"
$$;

-- getConfiguracionLorrinix: the company's configuration, its row and the companies linked to it;
-- an unknown company gives RESPUESTA without children.
CREATE OR REPLACE FUNCTION "getConfiguracionLorrinix"("IDKATIOS" varchar)
RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RESPUESTA",
        (SELECT xmlelement(name "LORRINIX", xmlattributes(k."IdKatios" AS "IdLorrinix", k."Empresa" AS "Empresa", k."IUEmpresa" AS "IUEmpresa"),
                (SELECT xmlagg(xmlelement(name "ASOCIADA", xmlattributes(a."Destino" AS "IdLorrinix", d."Empresa" AS "Empresa", a."CodCtivo" AS "CodCtivo")))
                 FROM "KatiosAsociados" a JOIN "Katios" d ON d."IdKatios" = a."Destino" WHERE a."Origen" = k."IdKatios"),
                (SELECT xmlagg(xmlelement(name "CONFIGFINANCIERA", xmlattributes(c."TasaMaxima" AS "TasaMaxima", c."PlazoMaximo" AS "PlazoMaximo")))
                 FROM "ConfigFinanciera" c WHERE c."IdKatios" = k."IdKatios"))
         FROM "Katios" k WHERE k."IdKatios" = $1))
$$;

-- SF_getLorrinixAsociada: the companies linked to the company, as a JSON array.
CREATE OR REPLACE FUNCTION "SF_getLorrinixAsociada"("IDKATIOS" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(json_build_object('IdLorrinix', a."Destino", 'Empresa', k."Empresa", 'CodCtivo', a."CodCtivo") ORDER BY a."Destino")::text
    FROM "KatiosAsociados" a JOIN "Katios" k ON k."IdKatios" = a."Destino" WHERE a."Origen" = $1
    HAVING count(*) > 0
$$;

-- TFM_GET_OFICINASXUSUARIO: the offices given to the system user, the principal one first.
CREATE OR REPLACE FUNCTION "TFM_GET_OFICINASXUSUARIO"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "OFICINA", xmlattributes(o."OFCodigo" AS "OFCodigo", o."OFNombre" AS "OFNombre", o."OFDireccion" AS "OFDireccion",
                      o."OFTelefono" AS "OFTelefono", CASE WHEN x."Principal" THEN 1 ELSE 0 END AS "Principal"))
    FROM "OficinasXUsuario" x JOIN "Oficinas" o ON o."IdKatios" = x."IdKatios" AND o."OFCodigo" = x."OFCodigo"
    WHERE x."IdKatios" = $1 AND x."TDoc" = $2 AND x."NDoc" = $3
    ORDER BY x."Principal" DESC, o."OFNombre"
$$;

-- GET_OFICINA: one office of the company as a JSON object, with its manager's name; none when the
-- code is unknown.
CREATE OR REPLACE FUNCTION "GET_OFICINA"("IdLorrinix" varchar, "OFCODIGO" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_build_object('OFCodigo', o."OFCodigo", 'OFNombre', o."OFNombre", 'OFDireccion', o."OFDireccion", 'OFTelefono', o."OFTelefono",
                             'OFEstado', o."OFEstado", 'Gerente', p."Nombres",
                             'Comerciales', (SELECT count(*) FROM "Comerciales" c WHERE c."IdKatios" = o."IdKatios" AND c."codOficina" = o."OFCodigo"))::text
    FROM "Oficinas" o LEFT JOIN "Personas" p ON p."IdKatios" = o."IdKatios" AND p."TDoc" = o."OFTDocGerente" AND p."NDoc" = o."OFNDocGerente"
    WHERE o."IdKatios" = $1 AND o."OFCodigo"::text = $2
$$;

-- ----- Product and financial configuration (servgen) -----
-- GET_TODASUSURA: the company's usury rates by period, the latest first.
CREATE OR REPLACE FUNCTION "GET_TODASUSURA"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "USURA", xmlattributes(to_char(u."FechaI", 'YYYY-MM-DD') AS "FechaI", to_char(u."FechaF", 'YYYY-MM-DD') AS "FechaF",
                      u."Valor" AS "Valor"))
    FROM "Usura" u WHERE u."IdKatios" = $1 ORDER BY u."FechaI" DESC
$$;

-- SP_GetProductosEmpresa: the company's loan products with their kind, line and late rate.
CREATE OR REPLACE FUNCTION "SP_GetProductosEmpresa"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "PRODUCTO", xmlattributes(p."Nombre" AS "Nombre", p."Tipo" AS "Tipo", p."Clasificacion" AS "Clasificacion",
                      p."Linea" AS "Linea", p."Mora" AS "Mora",
                      (SELECT count(*) FROM "Prestamos" x WHERE x."IdKatios" = p."IdKatios" AND x."Producto" = p."Nombre") AS "Prestamos"))
    FROM "ProductosxFondo" p WHERE p."IdKatios" = $1 ORDER BY p."Nombre"
$$;

-- ADMIN_DELETESECPROCESOSXPERFIL / ADMIN_ADDPROCESOSXPERFIL: the profile's state changes are taken
-- away and given again; a change the process's matrix lacks is refused.
CREATE OR REPLACE PROCEDURE "ADMIN_DELETESECPROCESOSXPERFIL"("IDKATIOS" varchar, "NOMPERFIL" varchar)
LANGUAGE sql AS $$
    DELETE FROM "ProcesosXPerfil" WHERE "IdKatios" = "IDKATIOS" AND "NomPerfil" = "NOMPERFIL"
$$;
CREATE OR REPLACE PROCEDURE "ADMIN_ADDPROCESOSXPERFIL"("IDKATIOS" varchar, "IDPROCESO" varchar, "NOMPERFIL" varchar, "ESTORIGEN" varchar,
    "SUBESTORIGEN" varchar, "ESTDESTINO" varchar, "SUBESTDESTINO" varchar, "XMLREGLAS" text DEFAULT '', "ACCION" varchar DEFAULT '1')
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "TMatrizProceso" WHERE "IDKatios" = "IDKATIOS" AND "IDProceso" = "IDPROCESO" AND "EstOrigen" = coalesce("ESTORIGEN", '')
                   AND "SubEstadoOri" = coalesce("SUBESTORIGEN", '') AND "EstDestino" = "ESTDESTINO" AND "SubEstadoDes" = "SUBESTDESTINO") THEN
        RAISE EXCEPTION 'El proceso % no pasa de % % a % %', "IDPROCESO", "ESTORIGEN", "SUBESTORIGEN", "ESTDESTINO", "SUBESTDESTINO";
    END IF;
    INSERT INTO "ProcesosXPerfil" VALUES ("IDKATIOS", "NOMPERFIL", "IDPROCESO", coalesce("ESTORIGEN", ''), coalesce("SUBESTORIGEN", ''),
        "ESTDESTINO", "SUBESTDESTINO", "XMLREGLAS", "ACCION")
    ON CONFLICT DO NOTHING;
END $$;

-- ADMIN_PERFILACIONPROCESOS: each profile with the state changes it may make.
CREATE OR REPLACE FUNCTION "ADMIN_PERFILACIONPROCESOS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "PERFIL", xmlattributes(x."NomPerfil" AS "NomPerfil"),
                      xmlagg(xmlelement(name "PROCESO", xmlattributes(x."IdProceso" AS "IdProceso", x."EstOrigen" AS "EstOrigen",
                             x."SubEstOrigen" AS "SubEstOrigen", x."EstDestino" AS "EstDestino", x."SubEstDestino" AS "SubEstDestino",
                             x."Accion" AS "Accion")) ORDER BY x."IdProceso", x."EstOrigen", x."EstDestino"))
    FROM "ProcesosXPerfil" x WHERE x."IdKatios" = $1 GROUP BY x."NomPerfil" ORDER BY x."NomPerfil"
$$;

-- ----- Process monitoring (servgen) -----
-- GEN_ActividaxProceso: the activities of the process with their states.
CREATE OR REPLACE FUNCTION "GEN_ActividaxProceso"("IdLorrinix" varchar, "IdProcesos" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "ACTIVIDAD", xmlattributes(a."Actividad" AS "Actividad", string_agg(a."Estado", ',' ORDER BY a."Estado") AS "Estados"))
    FROM "TEstadosXActividad" a WHERE a."IdKatios" = $1 AND a."IDProceso" = $2 GROUP BY a."Actividad" ORDER BY a."Actividad"
$$;

-- ADMIN_CUtasksSchedule: creates a scheduled task (Id empty or 0) or changes one; an unknown task or a
-- time that is not HH:MM is refused.
CREATE OR REPLACE PROCEDURE "ADMIN_CUtasksSchedule"("IDKATIOS" varchar, "Id" varchar, "NombreTarea" varchar, "Servicio" varchar,
    "CodPlantilla" varchar, "TipoProceso" varchar, "Estado" varchar, "HoraEjecucion" varchar, "ConfEntrada" varchar, "ConfSalida" varchar)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF coalesce($8, '') !~ '^([01][0-9]|2[0-3]):[0-5][0-9]$' THEN
        RAISE EXCEPTION 'La hora de ejecucion % no es valida', $8;
    END IF;
    IF coalesce($2, '') IN ('', '0') THEN
        INSERT INTO "TasksSchedule" ("IdLorrinix", "NombreTarea", "Servicio", "CodPlantilla", "TipoProceso", "Estado", "HoraEjecucion", "ConfEntrada", "ConfSalida")
        VALUES ($1, $3, $4, $5, $6, $7::integer, $8, $9, $10);
    ELSE
        UPDATE "TasksSchedule" SET "NombreTarea" = $3, "Servicio" = $4, "CodPlantilla" = $5, "TipoProceso" = $6, "Estado" = $7::integer,
            "HoraEjecucion" = $8, "ConfEntrada" = $9, "ConfSalida" = $10
        WHERE "IdLorrinix" = $1 AND "Id"::text = $2;
        IF NOT FOUND THEN
            RAISE EXCEPTION 'La tarea % no existe', $2;
        END IF;
    END IF;
END $$;

-- ADMIN_Tareas: the company's scheduled tasks.
CREATE OR REPLACE FUNCTION "ADMIN_Tareas"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "TAREA", xmlattributes(t."Id" AS "Id", t."NombreTarea" AS "NombreTarea", t."Servicio" AS "Servicio",
                      t."CodPlantilla" AS "CodPlantilla", t."TipoProceso" AS "TipoProceso", t."Estado" AS "Estado",
                      t."HoraEjecucion" AS "HoraEjecucion", t."IDPROCESO" AS "IdProceso",
                      to_char(t."UltimaEjecucion", 'YYYY-MM-DD"T"HH24:MI:SS') AS "UltimaEjecucion"))
    FROM "TasksSchedule" t WHERE t."IdLorrinix" = $1 ORDER BY t."Id"
$$;

-- ----- Reports (servgen) -----
-- REP_GETREPORTESXKATIOS: the company's report of the kind given by its id or template (expT, as
-- RNReporteBI.enviarReporteCorreo reads it); an unknown report is refused.
CREATE OR REPLACE FUNCTION "REP_GETREPORTESXKATIOS"("iIdKatios" varchar, "TDOC" varchar, "NDOC" varchar, "TIPOREPORTE" varchar, "IDREPORTE" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY SELECT xmlelement(name "expT", xmlattributes(n."IdNotificacion" AS "IDNOTIFICACION", n."IdRep" AS "IDREP", n."Nombre" AS "NOMBRE",
                        n."Descripcion" AS "DESCRIPCION", n."StoredName" AS "STOREDNAME", n."XMLAtributo" AS "XMLATRIBUTO"))
        FROM "NotificacionXKatios" n WHERE n."IdKatios" = "iIdKatios" AND coalesce(n."Tipo", 'BI') = coalesce(nullif("TIPOREPORTE", ''), 'BI')
          AND (coalesce("IDREPORTE", '') = '' OR n."IdNotificacion"::text = "IDREPORTE" OR n."IdRep" = "IDREPORTE")
        ORDER BY n."IdNotificacion";
    IF NOT FOUND THEN
        RAISE EXCEPTION 'El reporte % no existe', "IDREPORTE";
    END IF;
END $$;

-- REP_GETREPORTESBI: one BI report with its template's description.
CREATE OR REPLACE FUNCTION "REP_GETREPORTESBI"("IdKatios" varchar, "IDBI" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "REPORTEBI", xmlattributes(n."IdNotificacion" AS "IdNotificacion", n."IdRep" AS "IdRep", n."Nombre" AS "Nombre",
                      n."Descripcion" AS "Descripcion", n."StoredName" AS "StoredName", r."Descripcion" AS "Plantilla"))
    FROM "NotificacionXKatios" n LEFT JOIN "RPTemplate" r ON r."IdKatios" = n."IdKatios" AND r."IdRep" = n."IdRep"
    WHERE n."IdKatios" = $1 AND (n."IdNotificacion"::text = $2 OR n."IdRep" = $2)
$$;

-- getSPReportes: the procedures the company's reports may run.
CREATE OR REPLACE FUNCTION "getSPReportes"("IDKATIOS" varchar, "TIPO" varchar DEFAULT '')
RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "SP", xmlattributes(r."SP" AS "SP", r."Descripcion" AS "Descripcion")) ORDER BY r."SP"))
    FROM "RepSPXReportes" r WHERE r."IdKatios" = $1
$$;

-- crearReporteNotificacionKatios: keeps the report's template (CodReportes, RPTemplate) and the report;
-- answers its ids. A procedure the company's reports may not run is refused.
CREATE OR REPLACE FUNCTION "crearReporteNotificacionKatios"("IDKATIOS" varchar, "NOMBRE" varchar, "DESCRIPCION" varchar, "STORED" varchar,
    "VALIDACIONES" text, "MRT" text)
RETURNS xml LANGUAGE plpgsql AS $$
DECLARE iCodigo integer; iNotificacion bigint; sRep varchar;
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "RepSPXReportes" WHERE "IdKatios" = "IDKATIOS" AND "SP" = "STORED") THEN
        RAISE EXCEPTION 'El procedimiento % no esta habilitado para reportes', "STORED";
    END IF;
    SELECT coalesce(max("IdCodigo"), 0) + 1 INTO iCodigo FROM "CodReportes" WHERE "IdKatios" = "IDKATIOS";
    SELECT coalesce(max("IdNotificacion"), 0) + 1 INTO iNotificacion FROM "NotificacionXKatios" WHERE "IdKatios" = "IDKATIOS";
    sRep := 'RPT-' || iNotificacion;
    INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES ("IDKATIOS", iCodigo, '2', "NOMBRE", "MRT");
    INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion", "ClaveValid") VALUES ("IDKATIOS", sRep, iCodigo, "DESCRIPCION", 'REPORTE');
    INSERT INTO "NotificacionXKatios" VALUES ("IDKATIOS", iNotificacion, sRep, 'BI', "NOMBRE", "DESCRIPCION", "STORED", "VALIDACIONES");
    RETURN xmlelement(name "RESPUESTA", xmlattributes(iNotificacion AS "IdNotificacion", sRep AS "IdRep"));
END $$;

-- crearReporteNotificacionXHub: a report the hubs print: its template (CodReportes, RPTemplate with the
-- actions it runs on) under the next number, and one M3NotificacionesXHub row for each hub of the company
-- (as getReportesByFiltrHub lists them) with the procedure of its data and no state it runs on yet.
CREATE OR REPLACE FUNCTION "crearReporteNotificacionXHub"("IDKATIOS" varchar, "DESCRIPCION" varchar, "DATA" varchar, "ACCIONES" varchar,
    "ConfImp" text, "MRT" text)
RETURNS xml LANGUAGE plpgsql AS $$
DECLARE iCodigo integer; sRep varchar;
BEGIN
    SELECT coalesce(max("IdCodigo"), 0) + 1 INTO iCodigo FROM "CodReportes" WHERE "IdKatios" = "IDKATIOS";
    SELECT (coalesce(max(r::integer), 0) + 1)::text INTO sRep FROM (SELECT "IdRep" FROM "RPTemplate" WHERE "IdKatios" = "IDKATIOS"
        UNION SELECT "IdRep" FROM "M3NotificacionesXHub" WHERE "IdKatios" = "IDKATIOS") x(r) WHERE r ~ '^[0-9]+$';
    INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES ("IDKATIOS", iCodigo, '2', "DESCRIPCION", "MRT");
    INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion", "Accion") VALUES ("IDKATIOS", sRep, iCodigo, "DESCRIPCION", "ACCIONES");
    INSERT INTO "M3NotificacionesXHub" ("IdKatios", "IdRep", "IDUbicacion", "IdHub", "Condiciones", "Data", "ConfImp")
    SELECT "IDKATIOS", sRep, h."IDUbicacion", h."IdHub", '{"Estados": []}', "DATA", "ConfImp" FROM "M3Hubs" h WHERE h."IdKatios" = "IDKATIOS";
    RETURN xmlelement(name "RESPUESTA", xmlattributes(sRep AS "IdRep"));
END $$;

-- editarReporteNotificacionKatios / editarReporteNotificacionHub: a report's data changed, its
-- template too when a new one comes; an unknown report, or a procedure the company's reports may not
-- run, is refused.
CREATE OR REPLACE FUNCTION "editarReporteNotificacionKatios"("IDKATIOS" varchar, "NOMBRE" varchar, "DESCRIPCION" varchar, "STORED" varchar,
    "VALIDACIONES" text, "MRT" text, "IDNOTIFICACION" bigint, "IDREPORTE" varchar)
RETURNS xml LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce("STORED", '') <> '' AND NOT EXISTS (SELECT 1 FROM "RepSPXReportes" WHERE "IdKatios" = "IDKATIOS" AND "SP" = "STORED") THEN
        RAISE EXCEPTION 'El procedimiento % no esta habilitado para reportes', "STORED";
    END IF;
    UPDATE "NotificacionXKatios" SET "Nombre" = "NOMBRE", "Descripcion" = "DESCRIPCION", "StoredName" = coalesce(nullif("STORED", ''), "StoredName"),
        "XMLAtributo" = "VALIDACIONES"
    WHERE "IdKatios" = "IDKATIOS" AND "IdNotificacion" = "IDNOTIFICACION" AND "IdRep" = "IDREPORTE";
    IF NOT FOUND THEN RAISE EXCEPTION 'El reporte % no existe', "IDNOTIFICACION"; END IF;
    UPDATE "CodReportes" c SET "Codigo" = "MRT", "Descripcion" = "NOMBRE" FROM "RPTemplate" r
    WHERE coalesce("MRT", '') <> '' AND r."IdKatios" = "IDKATIOS" AND r."IdRep" = "IDREPORTE" AND c."IdKatios" = r."IdKatios" AND c."IdCodigo" = r."IdCodigo";
    RETURN xmlelement(name "RESPUESTA", xmlattributes("IDNOTIFICACION" AS "IdNotificacion", "IDREPORTE" AS "IdRep"));
END $$;

CREATE OR REPLACE FUNCTION "editarReporteNotificacionHub"("IDKATIOS" varchar, "DESCRIPCION" varchar, "DATA" varchar, "ACCIONES" varchar,
    "MRT" text, "IDREPORTE" bigint)
RETURNS xml LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "M3NotificacionesXHub" SET "Data" = "DATA" WHERE "IdKatios" = "IDKATIOS" AND "IdRep" = "IDREPORTE"::text;
    IF NOT FOUND THEN RAISE EXCEPTION 'El reporte % no existe', "IDREPORTE"; END IF;
    UPDATE "RPTemplate" SET "Descripcion" = "DESCRIPCION", "Accion" = "ACCIONES" WHERE "IdKatios" = "IDKATIOS" AND "IdRep" = "IDREPORTE"::text;
    UPDATE "CodReportes" c SET "Codigo" = "MRT", "Descripcion" = "DESCRIPCION" FROM "RPTemplate" r
    WHERE coalesce("MRT", '') <> '' AND r."IdKatios" = "IDKATIOS" AND r."IdRep" = "IDREPORTE"::text AND c."IdKatios" = r."IdKatios" AND c."IdCodigo" = r."IdCodigo";
    RETURN xmlelement(name "RESPUESTA", xmlattributes("IDREPORTE" AS "IdRep"));
END $$;

-- insertarReportesAdicionales / getReporteAdicionalesById: a report's extra attributes.
CREATE OR REPLACE PROCEDURE "insertarReportesAdicionales"("IDKATIOS" varchar, "IDNOTIFICACION" bigint, "IDREP" varchar, "ATRIBUTO" varchar, "VALOR" varchar)
LANGUAGE sql AS $$
    INSERT INTO "ReportesAdic" VALUES ("IDKATIOS", "IDNOTIFICACION", "IDREP", "ATRIBUTO", "VALOR")
    ON CONFLICT ("IdKatios", "IdNotificacion", "Atributo") DO UPDATE SET "Valor" = EXCLUDED."Valor"
$$;
CREATE OR REPLACE FUNCTION "getReporteAdicionalesById"("IDKATIOS" varchar, "IDNOTIFICACION" bigint, "IDREPORTE" varchar)
RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "ADICIONAL", xmlattributes(a."Atributo" AS "Atributo", a."Valor" AS "Valor")) ORDER BY a."Atributo"))
    FROM "ReportesAdic" a WHERE a."IdKatios" = $1 AND a."IdNotificacion" = $2 AND (coalesce($3, '') = '' OR a."IdRep" = $3)
$$;
-- GetClasificacionByPerfil: the classes (extra attribute and value) of the BI reports that the user's
-- report profile runs (the profile as RNReporteBI.getReportesByFiltroKatios finds it), with how many each.
CREATE OR REPLACE FUNCTION "GetClasificacionByPerfil"("IdKatios" varchar, "USER" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "CLASIFICACION", xmlattributes(a."Atributo" AS "Atributo", a."Valor" AS "Valor", count(DISTINCT a."IdNotificacion") AS "Reportes"))
    FROM "UsuariosSistema" u
    JOIN "SECProcesosExpXPerfil" s ON s."IdKatios" = u."IdKatios" AND s."IdProceso" IN ('BI', 'FIN')
         AND s."NomPerfil" = CASE WHEN u."PERProcesosExp" = '' THEN u."PERDocumentos" ELSE coalesce(u."PERProcesosExp", u."PERDocumentos") END
    JOIN "ReportesAdic" a ON a."IdKatios" = s."IdKatios" AND a."IdNotificacion" = s."IdExportar"
    WHERE u."IdKatios" = $1 AND u."NDoc" = $2 GROUP BY a."Atributo", a."Valor" ORDER BY a."Atributo", a."Valor"
$$;

-- eliminarReporte: deletes the report with its extras and profiles; an unknown one is refused.
CREATE OR REPLACE PROCEDURE "eliminarReporte"("IDKATIOS" varchar, "TIPOREPORTE" varchar, "IDREP" varchar)
LANGUAGE plpgsql AS $$
DECLARE iNotificacion bigint;
BEGIN
    DELETE FROM "NotificacionXKatios" WHERE "IdKatios" = "IDKATIOS" AND "IdRep" = "IDREP" RETURNING "IdNotificacion" INTO iNotificacion;
    IF iNotificacion IS NULL THEN
        RAISE EXCEPTION 'El reporte % no existe', "IDREP";
    END IF;
    DELETE FROM "ReportesAdic" WHERE "IdKatios" = "IDKATIOS" AND "IdNotificacion" = iNotificacion;
    DELETE FROM "SECProcesosExpXPerfil" WHERE "IdKatios" = "IDKATIOS" AND "IdExportar" = iNotificacion;
END $$;

-- ADD_SECProcesosExpXPerfil / DEL_SECProcesosExpXPerfil: the BI reports a profile may run.
CREATE OR REPLACE PROCEDURE "ADD_SECProcesosExpXPerfil"("IdKatios" varchar, "NomPerfil" varchar, "IdExportar" varchar)
LANGUAGE sql AS $$
    INSERT INTO "SECProcesosExpXPerfil" VALUES ($1, $2, 'BI', $3::bigint) ON CONFLICT DO NOTHING
$$;
CREATE OR REPLACE PROCEDURE "DEL_SECProcesosExpXPerfil"("IdKatios" varchar, "NomPerfil" varchar)
LANGUAGE sql AS $$
    DELETE FROM "SECProcesosExpXPerfil" WHERE "IdKatios" = $1 AND "NomPerfil" = $2
$$;

-- REP_PROCESOSXESTADO: a report's data, the company's process instances in the state given (all
-- when empty) with their person.
CREATE OR REPLACE FUNCTION "REP_PROCESOSXESTADO"("IDKATIOS" varchar, "Estado" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "PROCESO", xmlattributes(t."IDProceso" AS "IDProceso", t."Ctivo" AS "Ctivo", t."Estado" AS "Estado",
                      t."SubEstado" AS "SubEstado", n."Nombres" AS "Nombres"))
    FROM "TProcesos" t LEFT JOIN "Personas" n ON n."IdKatios" = t."IDKatios" AND n."TDoc" = t."TDoc" AND n."NDoc" = t."NDoc"
    WHERE t."IDKatios" = $1 AND (coalesce($2, '') = '' OR t."Estado" = $2) ORDER BY t."IDProceso", t."Ctivo"
$$;

-- ----- The accounting journal (servgen) -----
-- SP_getDiarioEnc (RNDiario.getDiarioEnc): one journal entry as row Tabla="DIARIO", with its posting
-- headers (CONTAENC) and its loan (PRSTMSENC, the loan of the entry's account), as rows.
CREATE OR REPLACE FUNCTION "SP_getDiarioEnc"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "row", xmlattributes('DIARIO' AS "Tabla", d."IdDiario" AS "IdDiario", d."IdTrx" AS "IdTrx", t."Descripcion" AS "Transaccion",
                      to_char(d."FechaEfectiva", 'YYYY-MM-DD') AS "FechaEfectiva", d."Valor" AS "Valor", d."Nombre" AS "Nombre", d."Memo" AS "Memo",
                      d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", d."Cuenta" AS "Cuenta", d."Ref2" AS "Estado", d."Dato1" AS "Dato1", d."Dato2" AS "Dato2",
                      d."Dato3" AS "Dato3"))::text
    FROM "Diario" d LEFT JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx"
    WHERE d."IdKatios" = $1 AND d."IdDiario"::text = $2
    UNION ALL
    SELECT xmlelement(name "row", xmlattributes('CONTAENC' AS "Tabla", c."IdEncabezado" AS "IdEncabezado", c."IdTrx" AS "IdTrx", c."Valor" AS "Valor",
                      c."Referencia" AS "Referencia"))::text
    FROM "ContaENC" c WHERE c."IdKatios" = $1 AND c."IdDiario"::text = $2
    UNION ALL
    SELECT xmlelement(name "row", xmlattributes('PRSTMSENC' AS "Tabla", p."IdPrestamo" AS "IdPrestamo", p."Producto" AS "Producto",
                      p."IdEstado" AS "Estado", p."SaldoCapital" AS "SaldoCapital"))::text
    FROM "Diario" d JOIN "Prestamos" p ON p."IdKatios" = d."IdKatios" AND p."IdPrestamo"::text = d."Cuenta"
    WHERE d."IdKatios" = $1 AND d."IdDiario"::text = $2
$$;

-- get_diario_enc_m3 (RNDiario.getDiarioEnc for M3, Diario/get_diario_enc_m3): the entry as SP_getDiarioEnc
-- gives it, with the M3 processes it recorded (M3ENC) and their item headers (M3_ENCITEMS).
CREATE OR REPLACE FUNCTION "get_diario_enc_m3"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT * FROM "SP_getDiarioEnc"($1, $2)
    UNION ALL
    SELECT xmlelement(name "row", xmlattributes('M3ENC' AS "Tabla", p."IdM3" AS "IdM3", p."TMIdProceso" AS "IdProceso", p."TDoc" AS "TDoc",
                      p."NDoc" AS "NDoc", p."Valor" AS "Valor", p."EstadoDes" AS "Estado", p."SubEstadoDes" AS "SubEstado"))::text
    FROM "M3Procesos" p WHERE p."IdKatios" = $1 AND p."IDDiario" = $2
    UNION ALL
    SELECT xmlelement(name "row", xmlattributes('M3_ENCITEMS' AS "Tabla", e."IdEncabezado" AS "IdEncabezado", e."IdM3" AS "IdM3",
                      e."IdProceso" AS "IdProceso", e."Valor" AS "Valor", e."Referencia" AS "Referencia"))::text
    FROM "M3_EncItems" e WHERE e."IdKatios" = $1 AND e."IdDiario"::text = $2
$$;

-- getDiarioAdicionalesxDiario: the extra attributes of a journal entry (DiarioAdicionales).
CREATE OR REPLACE FUNCTION "getDiarioAdicionalesxDiario"("IDKATIOS" varchar, "IDDIARIO" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "ADICIONAL", xmlattributes(a."Atributo" AS "Atributo", a."Valor" AS "Valor")) ORDER BY a."Atributo"))
    FROM "DiarioAdicionales" a WHERE a."IdKatios" = $1 AND a."IdDiario" = $2
$$;

-- TFM_TransacionesPrestamo: the journal entries of a loan (its account), as a JSON array.
CREATE OR REPLACE FUNCTION "TFM_TransacionesPrestamo"("IDKATIOS" varchar, "IdPrestamo" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdDiario', d."IdDiario", 'IdTrx', d."IdTrx", 'Transaccion', t."Descripcion", 'Fecha', to_char(d."FechaEfectiva", 'YYYY-MM-DD'),
                    'Valor', d."Valor", 'Memo', d."Memo") ORDER BY d."IdDiario")::text
    FROM "Diario" d LEFT JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx"
    WHERE d."IdKatios" = $1 AND d."Cuenta" = $2
    HAVING count(*) > 0
$$;

-- ----- Staff in/out (servgen) -----
-- IO_ACUTALIZARSTATUSUSU: records the system user's entry (IN) or exit (OUT): row ERROR 0 when it
-- changes the user's status, 1 when the user already has it; an unknown user is refused.
CREATE OR REPLACE FUNCTION "IO_ACUTALIZARSTATUSUSU"("IdLorrinix" varchar, "NDoc" varchar, "TDoc" varchar, "Status" varchar)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE sAnterior varchar;
BEGIN
    SELECT coalesce(u."StatusIO", '') INTO sAnterior FROM "UsuariosSistema" u WHERE u."IdKatios" = $1 AND u."TDoc" = $3 AND u."NDoc" = $2;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'El usuario %-% no existe', $3, $2;
    END IF;
    IF sAnterior <> $4 THEN
        UPDATE "UsuariosSistema" SET "StatusIO" = $4 WHERE "IdKatios" = $1 AND "TDoc" = $3 AND "NDoc" = $2;
    END IF;
    RETURN QUERY SELECT xmlelement(name "row", xmlattributes(CASE WHEN sAnterior <> $4 THEN 0 ELSE 1 END AS "ERROR", $4 AS "Status"));
END $$;

-- ----- The loan-product portals (servgen) -----
-- ESK_GETPRESTAMOSACTIVOS (schools): the company's active loans by product, how many and their balance.
CREATE OR REPLACE FUNCTION "ESK_GETPRESTAMOSACTIVOS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PRESTAMOS", xmlattributes(p."Producto" AS "Producto", count(*) AS "Cantidad", sum(p."SaldoCapital") AS "Saldo"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."IdEstado" = 'VIGENTE' GROUP BY p."Producto" ORDER BY p."Producto"
$$;

-- ESK_GETTODOSCREDITOSCONSALDOS (schools): the loans disbursed by the date given that still owe a balance.
CREATE OR REPLACE FUNCTION "ESK_GETTODOSCREDITOSCONSALDOS"("IDKATIOS" varchar, "FECHA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CREDITO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", n."Nombres" AS "Nombres",
                      p."Producto" AS "Producto", p."Linea" AS "Linea", to_char(p."FechaDesembolso", 'YYYY-MM-DD') AS "FechaDesembolso",
                      p."SaldoCapital" AS "Saldo", p."ValorCuotaTotal" AS "Cuota"))
    FROM "Prestamos" p LEFT JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE p."IdKatios" = $1 AND p."SaldoCapital" > 0 AND p."FechaDesembolso" <= $2::date ORDER BY p."FechaDesembolso", p."IdPrestamo"
$$;

-- ESK_GETCREDITOSBYESTUDIANTE (schools): the student's loans that still owe a balance.
CREATE OR REPLACE FUNCTION "ESK_GETCREDITOSBYESTUDIANTE"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CREDITO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."Producto" AS "Producto", p."Linea" AS "Linea",
                      p."SaldoCapital" AS "Saldo", p."ValorCuotaTotal" AS "Cuota", p."IdEstado" AS "Estado"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3 AND p."SaldoCapital" > 0 ORDER BY p."IdPrestamo"
$$;

-- GET_ENCABEZADOAKZ (condos): the owner's heading, with how many loans are active and what they owe.
CREATE OR REPLACE FUNCTION "GET_ENCABEZADOAKZ"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "ENCABEZADO", xmlattributes(n."TDoc" AS "TDoc", n."NDoc" AS "NDoc", n."Nombres" AS "Nombres",
                      (SELECT count(*) FROM "Prestamos" p WHERE p."IdKatios" = n."IdKatios" AND p."TDoc" = n."TDoc" AND p."NDoc" = n."NDoc" AND p."IdEstado" = 'VIGENTE') AS "Creditos",
                      (SELECT coalesce(sum(p."SaldoCapital"), 0) FROM "Prestamos" p WHERE p."IdKatios" = n."IdKatios" AND p."TDoc" = n."TDoc" AND p."NDoc" = n."NDoc") AS "Saldo"))
    FROM "Personas" n WHERE n."IdKatios" = $1 AND n."TDoc" = $2 AND n."NDoc" = $3
$$;

-- GET_CATALOGOSXCOMERCIAL (catalogues): the catalogues the sales agent sells.
CREATE OR REPLACE FUNCTION "GET_CATALOGOSXCOMERCIAL"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CATALOGO", xmlattributes(c."IdCatalogo" AS "IdCatalogo", c."Nombre" AS "Nombre", to_char(c."Fecha", 'YYYY-MM-DD') AS "Fecha"))
    FROM "CatalogosXComercial" c WHERE c."IdLorrinix" = $1 AND c."Tdoc" = $2 AND c."Ndoc" = $3 ORDER BY c."Nombre"
$$;

-- ESK_GETEVENTOS (schools): the company's scheduled tasks that are active, the events its schedulers run.
CREATE OR REPLACE FUNCTION "ESK_GETEVENTOS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "EVENTO", xmlattributes(t."Id" AS "Id", t."NombreTarea" AS "NombreTarea", t."Servicio" AS "Servicio",
                      t."TipoProceso" AS "TipoProceso", t."HoraEjecucion" AS "HoraEjecucion",
                      to_char(t."UltimaEjecucion", 'YYYY-MM-DD"T"HH24:MI:SS') AS "UltimaEjecucion"))
    FROM "TasksSchedule" t WHERE t."IdLorrinix" = $1 AND t."Estado" = 1 ORDER BY t."HoraEjecucion", t."Id"
$$;

-- ESK_GETDETALLECOBROS (schools): what an application charges: its capital, instalment, administration and insurance.
CREATE OR REPLACE FUNCTION "ESK_GETDETALLECOBROS"("IDKATIOS" varchar, "SOLICITUD" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "COBRO", xmlattributes(s."IdSolicitud" AS "Solicitud", c.n AS "Concepto", c.v AS "Valor"))
    FROM "SolicitudesxFondo" s, LATERAL (VALUES (1, 'CAPITAL', s."Valor"), (2, 'CUOTA', s."ValorCuota"), (3, 'ADMINISTRACION', s."ValorAdmin"),
                                                (4, 'SEGURO', s."ValorSeguro")) c(o, n, v)
    WHERE s."IdKatios" = $1 AND s."IdSolicitud" = $2 AND c.v > 0 ORDER BY c.o
$$;

-- ESK_BUSQUEDAINVITACION (schools): the persons invited with that e-mail or mobile, in any company;
-- an invitation is pending until its person registers (the registration dates the password).
CREATE OR REPLACE FUNCTION "ESK_BUSQUEDAINVITACION"("EMAIL" varchar, "CELULAR" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "INVITACION", xmlattributes(p."IdKatios" AS "IdKatios", k."Empresa" AS "Empresa", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(p."Nombres", '') || ' ' || coalesce(p."Apellidos", '')) AS "Nombres", c."Tipo" AS "Tipo", c."Valor" AS "Valor",
                      c."Usuario" AS "Invita", to_char(c."FechaCreacion", 'YYYY-MM-DD') AS "Fecha", CASE WHEN p."PERCLVFECHA" IS NULL THEN 1 ELSE 0 END AS "Pendiente"))
    FROM "PContacto" c JOIN "Personas" p ON p."IdKatios" = c."IdKatios" AND p."TDoc" = c."TDoc" AND p."NDoc" = c."NDoc"
    JOIN "Katios" k ON k."IdKatios" = p."IdKatios"
    WHERE (c."Tipo" = 'CORREO' AND lower(c."Valor") = lower($1)) OR (c."Tipo" = 'MOVIL' AND c."Valor" = $2)
    ORDER BY p."IdKatios", c."IdContacto"
$$;

-- ESC_GETINVITACIONESPENDIENTES (schools): the persons the user (TDoc-NDoc) invited to the company who
-- have not registered yet (no password date), with their e-mail and mobile.
CREATE OR REPLACE FUNCTION "ESC_GETINVITACIONESPENDIENTES"("IDKATIOS" varchar, "USUARIO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "INVITACION", xmlattributes(p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(p."Nombres", '') || ' ' || coalesce(p."Apellidos", '')) AS "Nombres",
                      max(c."Valor") FILTER (WHERE c."Tipo" = 'CORREO') AS "Email", max(c."Valor") FILTER (WHERE c."Tipo" = 'MOVIL') AS "Celular",
                      to_char(min(c."FechaCreacion"), 'YYYY-MM-DD') AS "Fecha"))
    FROM "PContacto" c JOIN "Personas" p ON p."IdKatios" = c."IdKatios" AND p."TDoc" = c."TDoc" AND p."NDoc" = c."NDoc"
    WHERE c."IdKatios" = $1 AND c."Usuario" = $2 AND p."PERCLVFECHA" IS NULL
    GROUP BY p."TDoc", p."NDoc", p."Nombres", p."Apellidos" ORDER BY min(c."FechaCreacion"), p."NDoc"
$$;

-- ESK_BUSQUEDAHOME (schools): the company's loans whose holder's name or document, number or
-- description holds the text.
CREATE OR REPLACE FUNCTION "ESK_BUSQUEDAHOME"("IDKATIOS" varchar, "BUSQUEDA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESULTADO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(n."Nombres", '') || ' ' || coalesce(n."Apellidos", '')) AS "Nombres", p."Descripcion" AS "Descripcion",
                      p."Producto" AS "Producto", p."IdEstado" AS "Estado", p."SaldoCapital" AS "Saldo"))
    FROM "Prestamos" p LEFT JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE p."IdKatios" = $1 AND coalesce($2, '') <> ''
      AND (n."Nombres" || ' ' || coalesce(n."Apellidos", '') ILIKE '%' || $2 || '%' OR p."NDoc" = $2 OR p."IdPrestamo"::text = $2
           OR p."Descripcion" ILIKE '%' || $2 || '%')
    ORDER BY p."IdPrestamo"
$$;

-- The schools' home: ESK_GETHOME the company's loans (of the office, all when it is empty or 0) by state;
-- ESK_GETDETALLEHOME those of a state (TIPO) by product; ESK_GETDISCRIMINADOHOME those of the state and product.
CREATE OR REPLACE FUNCTION "ESK_GETHOME"("IDKATIOS" varchar, "OFICINA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "HOME", xmlattributes(p."IdEstado" AS "Tipo", count(*) AS "Cantidad", sum(p."CapitalInicial") AS "Capital",
                      sum(p."SaldoCapital") AS "Saldo"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND (coalesce($2, '') IN ('', '0') OR p."OFCodigo"::text = $2)
    GROUP BY p."IdEstado" ORDER BY p."IdEstado"
$$;

CREATE OR REPLACE FUNCTION "ESK_GETDETALLEHOME"("IDKATIOS" varchar, "TIPO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DETALLE", xmlattributes(p."Producto" AS "Producto", count(*) AS "Cantidad", sum(p."CapitalInicial") AS "Capital",
                      sum(p."SaldoCapital") AS "Saldo"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."IdEstado" = $2 GROUP BY p."Producto" ORDER BY p."Producto"
$$;

CREATE OR REPLACE FUNCTION "ESK_GETDISCRIMINADOHOME"("IDKATIOS" varchar, "TIPO" varchar, "producto" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PRESTAMO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(n."Nombres", '') || ' ' || coalesce(n."Apellidos", '')) AS "Nombres", p."Linea" AS "Linea",
                      p."CapitalInicial" AS "Capital", p."SaldoCapital" AS "Saldo"))
    FROM "Prestamos" p LEFT JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE p."IdKatios" = $1 AND p."IdEstado" = $2 AND p."Producto" = $3 ORDER BY p."IdPrestamo"
$$;

-- ESK_GETPRESTAMOS (schools): all the loans of a person.
CREATE OR REPLACE FUNCTION "ESK_GETPRESTAMOS"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PRESTAMO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."Descripcion" AS "Descripcion", p."Producto" AS "Producto",
                      p."Linea" AS "Linea", p."IdEstado" AS "Estado", p."CapitalInicial" AS "Capital", p."SaldoCapital" AS "Saldo",
                      p."ValorCuotaTotal" AS "Cuota", to_char(p."FechaDesembolso", 'YYYY-MM-DD') AS "FechaDesembolso"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3 ORDER BY p."IdPrestamo"
$$;

-- ESK_SOLICITUDESXESTADO (schools): how many of the company's applications are in each state and sub-state.
CREATE OR REPLACE FUNCTION "ESK_SOLICITUDESXESTADO"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "SOLICITUDES", xmlattributes(t."Estado" AS "Estado", t."SubEstado" AS "SubEstado", count(*) AS "Cantidad"))
    FROM "TProcesos" t WHERE t."IDKatios" = $1 AND t."IDProceso" = 'SOLICITUDES' GROUP BY t."Estado", t."SubEstado" ORDER BY t."Estado", t."SubEstado"
$$;

-- The condos (GARRIREX): a unit is a loan of a project (IdProyectoVenta), its owner the holder, its
-- monthly fees the instalments (AmortizacionDesembolso; Cpagadas of them paid), its extraordinary
-- fees the loan's charges of type CEX (PrestamosCargos).
-- GET_UNIDADESAKZ: the company's units with their owner and balance.
CREATE OR REPLACE FUNCTION "GET_UNIDADESAKZ"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "UNIDAD", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."IdProyectoVenta" AS "Proyecto", p."Descripcion" AS "Descripcion",
                      p."Solicitud" AS "Solicitud", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(n."Nombres", '') || ' ' || coalesce(n."Apellidos", '')) AS "Propietario", p."IdEstado" AS "Estado", p."SaldoCapital" AS "Saldo"))
    FROM "Prestamos" p LEFT JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE p."IdKatios" = $1 AND coalesce(p."IdProyectoVenta", '') <> '' ORDER BY p."IdProyectoVenta", p."IdPrestamo"
$$;

-- GARRIREX_GETTODOSCREDITOSCONSALDOS: the units started by the date that still owe a balance.
CREATE OR REPLACE FUNCTION "GARRIREX_GETTODOSCREDITOSCONSALDOS"("IDKATIOS" varchar, "FECHA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT u FROM "Prestamos" p, "GET_UNIDADESAKZ"($1) u
    WHERE p."IdKatios" = $1 AND p."IdPrestamo"::text = (xpath('/UNIDAD/@IdPrestamo', u))[1]::text AND p."SaldoCapital" > 0 AND p."FechaInicial" <= $2::date
$$;

-- GET_INFOGRAFICAAKZ: by project, its units, what they were lent and what they owe.
CREATE OR REPLACE FUNCTION "GET_INFOGRAFICAAKZ"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "GRAFICA", xmlattributes(p."IdProyectoVenta" AS "Proyecto", min(y."Descripcion") AS "Descripcion", count(*) AS "Unidades",
                      sum(p."CapitalInicial") AS "Capital", sum(p."SaldoCapital") AS "Saldo"))
    FROM "Prestamos" p LEFT JOIN "Proyectos" y ON y."IdKatios" = p."IdKatios" AND y."Proyecto" = p."IdProyectoVenta"
    WHERE p."IdKatios" = $1 AND coalesce(p."IdProyectoVenta", '') <> '' GROUP BY p."IdProyectoVenta" ORDER BY p."IdProyectoVenta"
$$;

-- GET_DETALLEHOMEAKZ: the units in a state (TIPO), of the owner when one is given, by project;
-- GET_DETALLEDISCRIMINADOHOMEAKZ: those of the state in one project (Concepto).
CREATE OR REPLACE FUNCTION "GET_DETALLEHOMEAKZ"("IDKATIOS" varchar, "TIPO" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DETALLE", xmlattributes(p."IdProyectoVenta" AS "Proyecto", count(*) AS "Unidades", sum(p."SaldoCapital") AS "Saldo"))
    FROM "Prestamos" p WHERE p."IdKatios" = $1 AND coalesce(p."IdProyectoVenta", '') <> '' AND p."IdEstado" = $2
      AND (coalesce($4, '') = '' OR (p."TDoc" = $3 AND p."NDoc" = $4))
    GROUP BY p."IdProyectoVenta" ORDER BY p."IdProyectoVenta"
$$;

CREATE OR REPLACE FUNCTION "GET_DETALLEDISCRIMINADOHOMEAKZ"("IDKATIOS" varchar, "TIPO" varchar, "Concepto" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT u FROM "Prestamos" p, "GET_UNIDADESAKZ"($1) u
    WHERE p."IdKatios" = $1 AND p."IdPrestamo"::text = (xpath('/UNIDAD/@IdPrestamo', u))[1]::text AND p."IdEstado" = $2 AND p."IdProyectoVenta" = $3
      AND (coalesce($5, '') = '' OR (p."TDoc" = $4 AND p."NDoc" = $5))
$$;

-- GET_BUSQUEDAHOMEAKZ: the units whose owner's name or document, number, project or description holds the text.
CREATE OR REPLACE FUNCTION "GET_BUSQUEDAHOMEAKZ"("IDKATIOS" varchar, "BUSQUEDA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT u FROM "GET_UNIDADESAKZ"($1) u
    WHERE coalesce($2, '') <> '' AND (u::text ILIKE '%"' || $2 || '"%' OR (xpath('/UNIDAD/@Propietario', u))[1]::text ILIKE '%' || $2 || '%'
                                      OR (xpath('/UNIDAD/@Descripcion', u))[1]::text ILIKE '%' || $2 || '%')
$$;

-- The monthly fees of a unit: each instalment with its due date and value.
CREATE OR REPLACE FUNCTION "fnCuotasUnidad"("IDKATIOS" varchar)
RETURNS TABLE("IdPrestamo" bigint, "Solicitud" varchar, "Proyecto" varchar, "Cuota" integer, "FechaVencimiento" date, "Valor" numeric, "Pagada" boolean)
LANGUAGE sql STABLE AS $$
    SELECT p."IdPrestamo", p."Solicitud", p."IdProyectoVenta", a."Cuota", a."FechaVencimiento",
           coalesce(p."ValorCuotaTotal", round(p."CapitalInicial" / nullif(p."Plazo", 0), 2)), a."Cuota" <= coalesce(p."Cpagadas", 0)
    FROM "Prestamos" p JOIN "AmortizacionDesembolso" a ON a."IdKatios" = p."IdKatios" AND a."IdPrestamo" = p."IdPrestamo"
    WHERE p."IdKatios" = $1 AND coalesce(p."IdProyectoVenta", '') <> ''
$$;

-- GARRIREX_GETfACTURACION: the fees the project's units are billed in the month (YYYY-MM).
CREATE OR REPLACE FUNCTION "GARRIREX_GETfACTURACION"("IDKATIOS" varchar, "PROYECTO" varchar, "MES" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "FACTURA", xmlattributes(c."IdPrestamo" AS "IdPrestamo", c."Cuota" AS "Cuota",
                      to_char(c."FechaVencimiento", 'YYYY-MM-DD') AS "FechaVencimiento", c."Valor" AS "Valor", CASE WHEN c."Pagada" THEN 'PAGADA' ELSE 'PENDIENTE' END AS "Estado"))
    FROM "fnCuotasUnidad"($1) c WHERE c."Proyecto" = $2 AND to_char(c."FechaVencimiento", 'YYYY-MM') = $3 ORDER BY c."FechaVencimiento", c."IdPrestamo"
$$;

-- GARRIREX_GetFacturasPendiente: the unit's fees due by today and not paid.
CREATE OR REPLACE FUNCTION "GARRIREX_GetFacturasPendiente"("IDKATIOS" varchar, "IDPRESTAMO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "FACTURA", xmlattributes(c."IdPrestamo" AS "IdPrestamo", c."Cuota" AS "Cuota",
                      to_char(c."FechaVencimiento", 'YYYY-MM-DD') AS "FechaVencimiento", c."Valor" AS "Valor"))
    FROM "fnCuotasUnidad"($1) c WHERE c."IdPrestamo"::text = $2 AND NOT c."Pagada" AND c."FechaVencimiento" <= current_date ORDER BY c."Cuota"
$$;

-- GARRIREX_GetCuotaExtraordinaria: the unit's extraordinary fees.
CREATE OR REPLACE FUNCTION "GARRIREX_GetCuotaExtraordinaria"("IDKATIOS" varchar, "IDPRESTAMO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CUOTAEXTRA", xmlattributes(c."IdPrestamo" AS "IdPrestamo", c."Nombre" AS "Nombre", c."Descripcion" AS "Descripcion",
                      c."Valor" AS "Valor", c."Activo" AS "Activo"))
    FROM "PrestamosCargos" c WHERE c."IdKatios" = $1 AND c."IdPrestamo" = $2 AND c."TipoCargo" = 'CEX' ORDER BY c."Orden", c."Nombre"
$$;

-- GARRIREX_GETVALORPAGARBYCREDITO: what the unit of the application owes by the date: its unpaid fees
-- due by then and its active extraordinary fees.
CREATE OR REPLACE FUNCTION "GARRIREX_GETVALORPAGARBYCREDITO"("IDKATIOS" varchar, "SOLICITUD" varchar, "FECHA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "VALORPAGAR", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."Solicitud" AS "Solicitud", f.n AS "Cuotas", f.v AS "ValorCuotas",
                      x.v AS "CuotasExtra", f.v + x.v AS "Total"))
    FROM "Prestamos" p,
         LATERAL (SELECT count(*) AS n, coalesce(sum(c."Valor"), 0) AS v FROM "fnCuotasUnidad"($1) c
                  WHERE c."IdPrestamo" = p."IdPrestamo" AND NOT c."Pagada" AND c."FechaVencimiento" <= $3::date) f,
         LATERAL (SELECT coalesce(sum(c."Valor"), 0) AS v FROM "PrestamosCargos" c
                  WHERE c."IdKatios" = p."IdKatios" AND c."IdPrestamo" = p."IdPrestamo"::text AND c."TipoCargo" = 'CEX' AND c."Activo" = 1) x
    WHERE p."IdKatios" = $1 AND p."Solicitud" = $2
$$;

-- get_InformacionCreditosxReferencia (catalogues): the loans the sales agent referred (Comercial
-- TDoc-NDoc), with the agent's commission on each.
CREATE OR REPLACE FUNCTION "get_InformacionCreditosxReferencia"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CREDITO", xmlattributes(p."IdPrestamo" AS "IdPrestamo", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      trim(coalesce(n."Nombres", '') || ' ' || coalesce(n."Apellidos", '')) AS "Nombres", p."Producto" AS "Producto",
                      p."IdEstado" AS "Estado", p."CapitalInicial" AS "Capital", p."SaldoCapital" AS "Saldo",
                      round(p."CapitalInicial" * coalesce(m."PComision", 0) / 100, 2) AS "Comision"))
    FROM "Prestamos" p LEFT JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    LEFT JOIN "Comerciales" m ON m."IdKatios" = p."IdKatios" AND m."TDoc" = $2 AND m."NDoc" = $3
    WHERE p."IdKatios" = $1 AND p."Comercial" = $2 || '-' || $3 ORDER BY p."IdPrestamo"
$$;

-- get_InformacionPagosxComercial (catalogues): the instalment payments (the company's IdTrxPCuota, 0810
-- when it names none) posted on the loans the agent referred, the newest first.
CREATE OR REPLACE FUNCTION "get_InformacionPagosxComercial"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PAGO", xmlattributes(d."IdDiario" AS "IdDiario", to_char(d."FechaEfectiva", 'YYYY-MM-DD') AS "Fecha", d."Cuenta" AS "IdPrestamo",
                      d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", d."Valor" AS "Valor", d."Memo" AS "Memo"))
    FROM "Diario" d JOIN "Prestamos" p ON p."IdKatios" = d."IdKatios" AND p."IdPrestamo"::text = d."Cuenta"
    JOIN "Katios" k ON k."IdKatios" = d."IdKatios"
    WHERE d."IdKatios" = $1 AND p."Comercial" = $2 || '-' || $3 AND d."IdTrx" = coalesce(nullif(k."IdTrxPCuota", ''), '0810')
    ORDER BY d."FechaEfectiva" DESC, d."IdDiario" DESC
$$;

-- OBVANEX_GETCONFIGPQRS: the company's PQR topics and frequent questions.
CREATE OR REPLACE FUNCTION "OBVANEX_GETCONFIGPQRS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "TEMA", xmlattributes(t."IdTema" AS "IdTema", t."Tipo" AS "Tipo", t."Descripcion" AS "Descripcion", t."Respuesta" AS "Respuesta"))
    FROM "OBVANEX_TEMASPQRS" t WHERE t."IdKatios" = $1 ORDER BY t."Tipo" DESC, t."Orden", t."IdTema"
$$;

-- ----- BPM process design (servgen) -----
-- Get_estado_destino_m3proceso: the states a process instance (IDM3, its TProcesos consecutive) may
-- go to from the one it is in; an unknown instance is refused.
CREATE OR REPLACE FUNCTION "Get_estado_destino_m3proceso"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar)
RETURNS SETOF xml LANGUAGE plpgsql STABLE AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "TProcesos" t WHERE t."IDKatios" = $1 AND t."IDProceso" = $3 AND t."Ctivo" = $2) THEN
        RAISE EXCEPTION 'El proceso % % no existe', $3, $2;
    END IF;
    RETURN QUERY SELECT xmlelement(name "DESTINO", xmlattributes(t."Estado" AS "Estado", t."SubEstado" AS "SubEstado", m."EstDestino" AS "EstDestino",
                        m."SubEstadoDes" AS "SubEstadoDes", m."Accion" AS "Accion", m."TRX" AS "TRX"))
        FROM "TProcesos" t JOIN "TMatrizProceso" m ON m."IDKatios" = t."IDKatios" AND m."IDProceso" = t."IDProceso"
                                                  AND m."EstOrigen" = t."Estado" AND m."SubEstadoOri" = t."SubEstado"
        WHERE t."IDKatios" = $1 AND t."IDProceso" = $3 AND t."Ctivo" = $2 ORDER BY m."EstDestino", m."SubEstadoDes";
END $$;

-- sf_getEstadoDestinoByIdM3: the same, those the profile may make (ProcesosXPerfil), in one RESPUESTA
-- with the instance's state.
CREATE OR REPLACE FUNCTION "sf_getEstadoDestinoByIdM3"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar, "PERFIL" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlattributes(max(t."Estado") AS "Estado", max(t."SubEstado") AS "SubEstado"),
           xmlagg(d ORDER BY d::text))
    FROM "TProcesos" t, "Get_estado_destino_m3proceso"($1, $2, $3) d
    WHERE t."IDKatios" = $1 AND t."IDProceso" = $3 AND t."Ctivo" = $2
      AND EXISTS (SELECT 1 FROM "ProcesosXPerfil" p WHERE p."IdKatios" = $1 AND p."NomPerfil" = $4 AND p."IdProceso" = $3
                  AND p."EstOrigen" = t."Estado" AND p."SubEstOrigen" = t."SubEstado"
                  AND p."EstDestino" = (xpath('/DESTINO/@EstDestino', d))[1]::text AND p."SubEstDestino" = (xpath('/DESTINO/@SubEstadoDes', d))[1]::text)
$$;

-- auCtivoXFondo: a kind of counter of the company (CtivosXFondo) created (CODCTIVO -1: the next code)
-- or changed; answered with its code as the RESPUESTA's text. An unknown code is refused.
CREATE OR REPLACE FUNCTION "auCtivoXFondo"("IDKATIOS" varchar, "CODCTIVO" varchar, "NOMBRE" varchar, "VALOR" varchar, "SIGLA" varchar, "TIPO" varchar)
RETURNS xml LANGUAGE plpgsql AS $$
DECLARE iCod integer := $2::integer;
BEGIN
    IF iCod = -1 THEN
        SELECT coalesce(max(c."CodCtivo"), 0) + 1 INTO iCod FROM "CtivosXFondo" c WHERE c."IdKatios" = $1;
        INSERT INTO "CtivosXFondo" VALUES ($1, iCod, $3, $4, $5, $6);
    ELSE
        UPDATE "CtivosXFondo" SET "Nombre" = $3, "Valor" = $4, "Sigla" = $5, "Tipo" = $6 WHERE "IdKatios" = $1 AND "CodCtivo" = iCod;
        IF NOT FOUND THEN RAISE EXCEPTION 'El consecutivo % no existe', iCod; END IF;
    END IF;
    RETURN xmlelement(name "RESPUESTA", iCod);
END $$;

-- auM3NotificacionesXHub: what a location's hub prints or mails (the report IdRep), added or changed.
CREATE OR REPLACE PROCEDURE "auM3NotificacionesXHub"("IDKATIOS" varchar, "IDREP" varchar, "IDUBICACION" varchar, "IDHUB" varchar, "TIPO" varchar,
    "CONDICIONES" varchar, "CORRER" varchar, "DATA" varchar, "CONFIMP" text)
LANGUAGE sql AS $$
    INSERT INTO "M3NotificacionesXHub" ("IdKatios", "IdRep", "IDUbicacion", "IdHub", "Tipo", "Condiciones", "Correr", "Data", "ConfImp")
    VALUES ($1, $2, $3, $4, coalesce(nullif($5, ''), '1')::integer, coalesce(nullif($6, ''), '{}'), coalesce(nullif($7, ''), 'L'), $8, $9)
    ON CONFLICT ("IdKatios", "IdRep", "IDUbicacion", "IdHub") DO UPDATE SET "Tipo" = EXCLUDED."Tipo", "Condiciones" = EXCLUDED."Condiciones",
        "Correr" = EXCLUDED."Correr", "Data" = EXCLUDED."Data", "ConfImp" = EXCLUDED."ConfImp"
$$;

-- auM3TActividadProceso: a process of an activity, added with the activity's number (a new one for a
-- new activity) or changed.
CREATE OR REPLACE FUNCTION "auM3TActividadProceso"("IDKATIOS" varchar, "ACTIVIDAD" varchar, "IDPROCESO" varchar, "DESCPROCESO" varchar,
    "JCONFIGURACION" varchar, "CreaUsuario" boolean, "XMLBpmn" text)
RETURNS SETOF xml LANGUAGE plpgsql AS $$
DECLARE iActividad integer;
BEGIN
    SELECT coalesce(max(a."IdActividad") FILTER (WHERE a."Actividad" = $2), max(a."IdActividad") + 1, 1) INTO iActividad
    FROM "M3TActividadesProcesos" a WHERE a."IdLorrinix" = $1;
    UPDATE "M3TActividadesProcesos" a SET "Nombre" = $4, "JConfiguracion" = $5, "CreaUsuario" = $6, "XMLBpmn" = $7
    WHERE a."IdLorrinix" = $1 AND a."Actividad" = $2 AND a."IdProceso" = $3;
    IF NOT FOUND THEN
        INSERT INTO "M3TActividadesProcesos" ("IdLorrinix", "IdActividad", "Actividad", "IdProceso", "Nombre", "Orden", "JConfiguracion", "CreaUsuario", "XMLBpmn")
        SELECT $1, iActividad, $2, $3, $4, coalesce(max(a."Orden"), 0) + 1, $5, $6, $7 FROM "M3TActividadesProcesos" a WHERE a."IdLorrinix" = $1 AND a."Actividad" = $2;
    END IF;
    RETURN QUERY SELECT xmlelement(name "PROCESO", xmlattributes($3 AS "IdProceso", iActividad AS "IdActividad"));
END $$;

-- update_OldProceso: the process definition keeps the journal entry of its change.
CREATE OR REPLACE FUNCTION "update_OldProceso"("IDKATIOS" varchar, "IDDIARIO" varchar, "IDPROCESO" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    UPDATE "M3TActividadesProcesos" SET "IdDiario" = $2 WHERE "IdLorrinix" = $1 AND "IdProceso" = $3
    RETURNING xmlelement(name "PROCESO", xmlattributes("IdProceso" AS "IdProceso", "IdDiario" AS "IdDiario"))
$$;

-- auTActividadProceso: an activity (state) of the process with its times in minutes.
CREATE OR REPLACE FUNCTION "auTActividadProceso"("IDKATIOS" varchar, "IDPROCESO" varchar, "ACTIVIDAD" varchar, "TIEMPOOK" integer,
    "TIEMPOADVERTENCIA" integer, "LINK" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    INSERT INTO "TActividadesProcesos" AS t ("IDKatios", "IDProceso", "Actividad", "TiempoOK", "TiempoAdvertencia", "Orden", "Link")
    SELECT $1, $2, $3, $4, $5, (SELECT count(*) FROM "TActividadesProcesos" x WHERE x."IDKatios" = $1 AND x."IDProceso" = $2) + 1, $6
    ON CONFLICT ("IDKatios", "IDProceso", "Actividad") DO UPDATE SET "TiempoOK" = EXCLUDED."TiempoOK",
        "TiempoAdvertencia" = EXCLUDED."TiempoAdvertencia", "Link" = EXCLUDED."Link"
    RETURNING xmlelement(name "ACTIVIDAD", xmlattributes(t."Actividad" AS "Actividad"))
$$;

-- adelRefsConfXProceso: a payment or shipping form offered at an activity of the process.
CREATE OR REPLACE FUNCTION "adelRefsConfXProceso"("IDKATIOS" varchar, "IDActividad" numeric, "IdProceso" varchar, "Actividad" varchar, "SubEstado" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    INSERT INTO "RefsConfXProceso" VALUES ($1, $3, $4, $5, $2) ON CONFLICT DO NOTHING
    RETURNING xmlelement(name "REF", xmlattributes("Actividad" AS "Actividad", "IDActividad" AS "IDActividad"))
$$;

-- auM3DinXProcesos: a dynamic field an activity of the process asks for.
CREATE OR REPLACE FUNCTION "auM3DinXProcesos"("IDKATIOS" varchar, "IDPROCESO" varchar, "IDSUBPROCESO" varchar, "IDDINAMICA" varchar,
    "TIPODINAM" varchar, "TITULO" varchar, "ESTRUCTURADESTINO" varchar, "VDEFAULT" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    INSERT INTO "M3DinXProcesos" AS d ("IdKatios", "IdProceso", "IdSubProceso", "IdDinamica", "TipoDinam", "Titulo", "EstructuraDestino", "VDefault")
    VALUES ($1, $2, coalesce($3, ''), $4, $5, $6, $7, $8)
    ON CONFLICT ("IdKatios", "IdProceso", "IdSubProceso", "IdDinamica") DO UPDATE SET "TipoDinam" = EXCLUDED."TipoDinam", "Titulo" = EXCLUDED."Titulo",
        "EstructuraDestino" = EXCLUDED."EstructuraDestino", "VDefault" = EXCLUDED."VDefault"
    RETURNING xmlelement(name "DINAMICA", xmlattributes(d."IdDinamica" AS "IdDinamica"))
$$;

-- auMatrizProcesos: a state change of the process (TMatrizProceso), answered with its action as the
-- RESPUESTA's text; a transaction the company lacks is refused.
CREATE OR REPLACE FUNCTION "auMatrizProcesos"("IDKATIOS" varchar, "IDPROCESO" varchar, "ESTORIGEN" varchar, "SUBESTADOORI" varchar, "ESTDESTINO" varchar,
    "SUBESTADODES" varchar, "ACCION" varchar, "TRX" varchar, "TMPMENSAJE" varchar DEFAULT NULL, "TMPVALIDACIONES" varchar DEFAULT NULL)
RETURNS xml LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce($8, '') <> '' AND NOT EXISTS (SELECT 1 FROM "TRX" t WHERE t."IdKatios" = $1 AND t."IdTrx" = $8) THEN
        RAISE EXCEPTION 'La transaccion % no existe', $8;
    END IF;
    INSERT INTO "TMatrizProceso" AS m ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "Accion", "TRX", "TMPMensaje", "TMPValidaciones")
    VALUES ($1, $2, coalesce($3, ''), coalesce($4, ''), $5, $6, $7, $8, $9, $10)
    ON CONFLICT ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes") DO UPDATE SET "Accion" = EXCLUDED."Accion",
        "TRX" = EXCLUDED."TRX", "TMPMensaje" = EXCLUDED."TMPMensaje", "TMPValidaciones" = EXCLUDED."TMPValidaciones";
    RETURN xmlelement(name "RESPUESTA", $7);
END $$;

-- auM3TrxSaldos: a posting the change's action makes on a balance (M3TrxProcesamiento).
CREATE OR REPLACE FUNCTION "auM3TrxSaldos"("IDKATIOS" varchar, "CONCEPTO" varchar, "TABLA" varchar, "TMACCION" varchar, "ACCION" varchar, "VALOR" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    INSERT INTO "M3TrxProcesamiento" ("IdKatios", "Id", "TMAccion", "Concepto", "Tabla", "Accion", "Valor")
    SELECT $1, coalesce(max(t."Id"), 0) + 1, $4, $2, $3, $5, $6 FROM "M3TrxProcesamiento" t WHERE t."IdKatios" = $1
    RETURNING xmlelement(name "M3TrxSaldos", xmlattributes("Id" AS "Id"))
$$;

-- auSECProcesosXPerfil: the profile that may make the state change (ProcesosXPerfil).
CREATE OR REPLACE FUNCTION "auSECProcesosXPerfil"("IDKATIOS" varchar, "IDPROCESO" varchar, "ESTORIGEN" varchar, "SUBESTADOORI" varchar, "ESTDESTINO" varchar,
    "SUBESTADODES" varchar, "XMLREGLAS" varchar, "NOMPERFIL" varchar, "ACCION" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    INSERT INTO "ProcesosXPerfil" AS x VALUES ($1, $8, $2, coalesce($3, ''), coalesce($4, ''), $5, $6, $7, $9)
    ON CONFLICT ("IdKatios", "NomPerfil", "IdProceso", "EstOrigen", "SubEstOrigen", "EstDestino", "SubEstDestino") DO UPDATE SET
        "XMLReglas" = EXCLUDED."XMLReglas", "Accion" = EXCLUDED."Accion"
    RETURNING xmlelement(name "PERFIL", xmlattributes(x."NomPerfil" AS "NomPerfil"))
$$;

-- get_M3TActividadesProcesosByIdProceso: the process's design as RNBPM reads it back: the process with
-- its state changes (listTMatrizProceso) and its activities (listTActividadesProceso).
CREATE OR REPLACE FUNCTION "get_M3TActividadesProcesosByIdProceso"("IDKATIOS" varchar, "IDPROCESO" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", (SELECT xmlelement(name "M3TActividadesProcesos", xmlattributes(a."Actividad" AS "Actividad", a."IdProceso" AS "IdProceso",
               a."Nombre" AS "DescProceso", a."JConfiguracion" AS "JConfiguracion", a."XMLBpmn" AS "XMLBpmn",
               CASE WHEN a."CreaUsuario" THEN 'true' ELSE 'false' END AS "CreaUsuario"),
           (SELECT xmlagg(xmlelement(name "listTMatrizProceso", xmlattributes(m."EstOrigen" AS "Estado", m."SubEstadoOri" AS "SubEstado",
                   m."EstDestino" AS "EstadoDes", m."SubEstadoDes" AS "SubEstadoDes", m."Accion" AS "Accion", m."TRX" AS "Trx",
                   m."TMPMensaje" AS "TMPMensaje", m."TMPValidaciones" AS "TMPValidaciones")) ORDER BY m."EstOrigen", m."EstDestino")
            FROM "TMatrizProceso" m WHERE m."IDKatios" = a."IdLorrinix" AND m."IDProceso" = a."IdProceso"),
           (SELECT xmlagg(xmlelement(name "listTActividadesProceso", xmlattributes(t."IDProceso" AS "IDProceso", t."Actividad" AS "Actividad",
                   t."TiempoOK" AS "TiempoOK", t."TiempoAdvertencia" AS "TiempoAdvertencia", 'MIN' AS "UnidadTiempo", t."Link" AS "Link")) ORDER BY t."Orden")
            FROM "TActividadesProcesos" t WHERE t."IDKatios" = a."IdLorrinix" AND t."IDProceso" = a."IdProceso"))
        FROM "M3TActividadesProcesos" a WHERE a."IdLorrinix" = $1 AND a."IdProceso" = $2 LIMIT 1))
$$;

-- GRL_GETALLTACTIVIDADESPROCESOS: every activity of the company's processes with its times.
CREATE OR REPLACE FUNCTION "GRL_GETALLTACTIVIDADESPROCESOS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "TActividadesProcesos", xmlattributes(t."IDProceso" AS "IDProceso", t."Actividad" AS "Actividad", t."TiempoOK" AS "TiempoOK",
                      t."TiempoAdvertencia" AS "TiempoAdvertencia", 'MIN' AS "UnidadTiempo", t."Link" AS "Link"))
    FROM "TActividadesProcesos" t WHERE t."IDKatios" = $1 ORDER BY t."IDProceso", t."Orden"
$$;

-- SF_GET_TRACKING_PROCESO: the history of one process instance, each state with the minutes it took
-- (until now for the current one) against its activity's times: VERDE on time, AMARILLO past the
-- time, ROJO past the warning.
CREATE OR REPLACE FUNCTION "SF_GET_TRACKING_PROCESO"("IDKATIOS" varchar, "IDPROCESO" varchar, "CTIVO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('Estado', d."Estado", 'SubEstado', d."SubEstado", 'Inicio', d."FechaHoraIni", 'Fin', d."FechaHoraFin",
               'Minutos', m.minutos, 'TiempoOK', t."TiempoOK", 'TiempoAdvertencia', t."TiempoAdvertencia",
               'Semaforo', CASE WHEN t."TiempoOK" IS NULL OR m.minutos <= t."TiempoOK" THEN 'VERDE'
                                WHEN m.minutos <= t."TiempoAdvertencia" THEN 'AMARILLO' ELSE 'ROJO' END) ORDER BY d."FechaHoraIni", d."Id")::text
    FROM "TDetalleProcesos" d
    CROSS JOIN LATERAL (SELECT floor(extract(epoch FROM coalesce(d."FechaHoraFin", localtimestamp) - d."FechaHoraIni") / 60)::integer AS minutos) m
    LEFT JOIN "TActividadesProcesos" t ON t."IDKatios" = d."IDKatios" AND t."IDProceso" = d."IDProceso" AND t."Actividad" = d."SubEstado"
    WHERE d."IDKatios" = $1 AND d."IDProceso" = $2 AND d."CTivo" = $3
    HAVING count(*) > 0
$$;

-- ----- Security admin (servgen) -----
-- SF_GETOPCIONESXPERFIL: the options of the application (under the form FORMA when given) that the
-- profile has, with their authorisation, as a JSON array.
CREATE OR REPLACE FUNCTION "SF_GETOPCIONESXPERFIL"("IDKATIOS" varchar, "PERFIL" varchar, "APLICACION" varchar, "FORMA" varchar DEFAULT '')
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdSec', o."IdSec", 'Descripcion', o."Descripcion", 'Tipo', o."Tipo", 'IdPadre', o."IdPadre",
                    'Seleccion', x."Seleccion", 'Autorizacion', x."JAutorizacion") ORDER BY o."Orden", o."IdSec")::text
    FROM "SECOpcionesXPerfil" x JOIN "SECOpciones" o ON o."IdKatios" = x."IdKatios" AND o."IdSec" = x."IdSec"
    WHERE x."IdKatios" = $1 AND x."NomPerfil" = $2 AND (coalesce($3, '') = '' OR o."Aplicacion" = $3)
      AND (coalesce($4, '') = '' OR o."IdSec" = $4 OR o."IdPadre" = $4)
    HAVING count(*) > 0
$$;

-- SP_ProcesosXUsuario: the unfinished process instances assigned to the user (asignaciones), of the
-- process when given.
CREATE OR REPLACE FUNCTION "SP_ProcesosXUsuario"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "IDPROCESO" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PROCESO", xmlattributes(t."IDProceso" AS "IDProceso", t."Ctivo" AS "Ctivo", t."Estado" AS "Estado", t."SubEstado" AS "SubEstado",
                      to_char(a."Fecha", 'YYYY-MM-DD"T"HH24:MI:SS') AS "FechaAsignacion"))
    FROM "asignaciones" a JOIN "TProcesos" t ON t."IDKatios" = a."IDKatios" AND t."IDProceso" = a."IDProceso" AND t."Ctivo" = a."CTivo"
    WHERE a."IDKatios" = $1 AND a."TDoc" = $2 AND a."NDoc" = $3 AND (coalesce($4, '') = '' OR a."IDProceso" = $4)
      AND t."FTerminado" IS NULL AND coalesce(t."EstadoGeneral", 'PROCESO') = 'PROCESO'
    ORDER BY a."Fecha", t."Ctivo"
$$;

-- W9TF_getPerfilesByTipo (RNGral.getPerfiles): the company's profiles of a type, as a JSON array.
CREATE OR REPLACE FUNCTION "W9TF_getPerfilesByTipo"("IdLorrinix" varchar, "TipoPerfil" integer)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('NomPerfil', f."NomPerfil", 'Nivel', f."Nivel", 'TipoPerfil', f."TipoPerfil", 'PaginaHome', f."PaginaHome")
                    ORDER BY f."NomPerfil")::text
    FROM "Perfiles" f WHERE f."IdKatios" = $1 AND f."TipoPerfil" = $2::text
    HAVING count(*) > 0
$$;

-- GetPerfilacionByComponente / GetControlesPerfilacion (RNSesion): the controls (options) under a
-- component (an option of the company) with whether the profile has each, and its authorisation;
-- the second one for every component. An unknown profile answers ERROR and DESCRIPCION.
CREATE OR REPLACE FUNCTION "GetPerfilacionByComponente"("IDKATIOS" varchar, "NOMPERFIL" varchar, "COMPONENTE" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "CONTROL", xmlattributes(o."IdPadre" AS "Componente", o."IdSec" AS "IdSec", o."Descripcion" AS "Descripcion",
                      o."Tipo" AS "Tipo", CASE WHEN x."IdSec" IS NULL THEN 'false' ELSE 'true' END AS "Habilitado",
                      x."Seleccion" AS "Seleccion", x."JAutorizacion" AS "Autorizacion"))
    FROM "SECOpciones" o
    LEFT JOIN "SECOpcionesXPerfil" x ON x."IdKatios" = o."IdKatios" AND x."IdSec" = o."IdSec" AND x."NomPerfil" = $2
    WHERE o."IdKatios" = $1 AND o."IdPadre" = $3
      AND EXISTS (SELECT 1 FROM "Perfiles" f WHERE f."IdKatios" = $1 AND f."NomPerfil" = $2)
    UNION ALL
    SELECT xmlconcat(xmlelement(name "ERROR", 1), xmlelement(name "DESCRIPCION", 'El perfil ' || $2 || ' no existe'))
    WHERE NOT EXISTS (SELECT 1 FROM "Perfiles" f WHERE f."IdKatios" = $1 AND f."NomPerfil" = $2)
$$;
CREATE OR REPLACE FUNCTION "GetControlesPerfilacion"("IDKATIOS" varchar, "NOMPERFIL" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "COMPONENTE", xmlattributes(c."IdSec" AS "IdSec", c."Descripcion" AS "Descripcion"),
                      xmlagg(g ORDER BY g::text))
    FROM "SECOpciones" c, "GetPerfilacionByComponente"($1, $2, c."IdSec") g
    WHERE c."IdKatios" = $1 AND EXISTS (SELECT 1 FROM "Perfiles" f WHERE f."IdKatios" = $1 AND f."NomPerfil" = $2)
    GROUP BY c."IdSec", c."Descripcion"
    UNION ALL
    SELECT * FROM "GetPerfilacionByComponente"($1, $2, NULL) WHERE NOT EXISTS (SELECT 1 FROM "Perfiles" f WHERE f."IdKatios" = $1 AND f."NomPerfil" = $2)
$$;

-- W9TF_getReglaAsignacion / W9TF_setReglaAsignacion: the rule a product's processes are handed out by,
-- as [{"REGLA": ...}], and the rule kept again with its next turn.
CREATE OR REPLACE FUNCTION "W9TF_getReglaAsignacion"("IDKATIOS" varchar, "IDPRODUCTO" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_build_array(json_build_object('REGLA', r."Regla"::json))::text
    FROM "W9TF_ReglasAsignacion" r WHERE r."IdKatios" = $1 AND r."IdProducto" = $2
$$;
CREATE OR REPLACE PROCEDURE "W9TF_setReglaAsignacion"("IDKATIOS" varchar, "IDPRODUCTO" varchar, "REGLA" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "W9TF_ReglasAsignacion" SET "Regla" = $3::json::text WHERE "IdKatios" = $1 AND "IdProducto" = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'El producto % no tiene regla de asignacion', $2; END IF;
END $$;

-- W9TF_setPersonaTProcesos: the process instance is assigned to the user (asignaciones, what
-- SP_ProcesosXUsuario lists); an unknown instance or a person who is no system user is refused.
CREATE OR REPLACE PROCEDURE "W9TF_setPersonaTProcesos"("IDKATIOS" varchar, "CTIVO" varchar, "NDOC" varchar, "TDOC" varchar, "IDPROCESO" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "TProcesos" t WHERE t."IDKatios" = $1 AND t."IDProceso" = $5 AND t."Ctivo" = $2) THEN
        RAISE EXCEPTION 'El proceso % % no existe', $5, $2;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "UsuariosSistema" u WHERE u."IdKatios" = $1 AND u."TDoc" = $4 AND u."NDoc" = $3) THEN
        RAISE EXCEPTION 'El usuario %-% no existe', $4, $3;
    END IF;
    UPDATE "asignaciones" SET "Estado" = 'REASIGNADO' WHERE "IDKatios" = $1 AND "IDProceso" = $5 AND "CTivo" = $2 AND "Estado" = 'ASIGNADO';
    INSERT INTO "asignaciones" ("IDKatios", "IDProceso", "CTivo", "Fecha", "Estado", "TDoc", "NDoc") VALUES ($1, $5, $2, localtimestamp, 'ASIGNADO', $4, $3);
    UPDATE "TProcesos" SET "FechaHoraUsuario" = localtimestamp WHERE "IDKatios" = $1 AND "IDProceso" = $5 AND "Ctivo" = $2;
END $$;

-- TFM_GETCAPTURASXESTADO (RNGral.getCapturasXEstado): the captures (options of kind CAPTURA) of the
-- application's form that the profile has, in the state given: a capture whose authorisation lists
-- its states ({"Estados": [...]}) only in those. A JSON array.
CREATE OR REPLACE FUNCTION "TFM_GETCAPTURASXESTADO"("IdLorrinix" varchar, "IdAplicacion" varchar, "IdForma" varchar, "NomPerfil" varchar, "Estado" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_agg(json_build_object('IdSec', o."IdSec", 'Descripcion', o."Descripcion", 'Seleccion', x."Seleccion", 'Estado', $5)
                    ORDER BY o."Orden", o."IdSec")::text
    FROM "SECOpciones" o JOIN "SECOpcionesXPerfil" x ON x."IdKatios" = o."IdKatios" AND x."IdSec" = o."IdSec" AND x."NomPerfil" = $4
    WHERE o."IdKatios" = $1 AND o."Aplicacion" = $2 AND o."IdPadre" = $3 AND o."Tipo" = 'CAPTURA'
      AND (coalesce(x."JAutorizacion", '') !~ '"Estados"' OR x."JAutorizacion"::jsonb->'Estados' ? $5)
    HAVING count(*) > 0
$$;

-- getDiccionarioIdioma: the company's texts in the language, each key with its text.
CREATE OR REPLACE FUNCTION "getDiccionarioIdioma"("IDKATIOS" varchar, "IDIOMA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "TEXTO", xmlattributes(d."Clave" AS "Clave", d."Texto" AS "Texto"))
    FROM "DiccionarioIdioma" d WHERE d."IdKatios" = $1 AND d."Idioma" = upper($2) ORDER BY d."Clave"
$$;

-- ADMIN_CRUDPERTIPODEF: a person type of the company kept (ESTADO 1) or deleted (ESTADO 0), with its
-- details; a type that persons hold is not deleted.
CREATE OR REPLACE PROCEDURE "ADMIN_CRUDPERTIPODEF"("IDKATIOS" varchar, "ID" varchar, "TIPO" varchar, "ESTADO" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF "ESTADO" = '1' THEN
        INSERT INTO "PerTipoDef" ("IdKatios", "Id", "Descripcion") VALUES ("IDKATIOS", "ID", "TIPO")
        ON CONFLICT ("IdKatios", "Id") DO UPDATE SET "Descripcion" = EXCLUDED."Descripcion";
    ELSE
        IF EXISTS (SELECT 1 FROM "PerXTipo" x WHERE x."IdKatios" = "IDKATIOS" AND x."Id" = "ID") THEN
            RAISE EXCEPTION 'El tipo % tiene personas', "ID";
        END IF;
        DELETE FROM "PerTipoDefAdicional" WHERE "IdKatios" = "IDKATIOS" AND "Id" = "ID";
        DELETE FROM "PerTipoDef" WHERE "IdKatios" = "IDKATIOS" AND "Id" = "ID";
    END IF;
END $$;

-- ADMIN_CRUDPERTIPODEFDETALLE: a detail of the person type kept (ESTADO 1) or taken away.
CREATE OR REPLACE PROCEDURE "ADMIN_CRUDPERTIPODEFDETALLE"("IDKATIOS" varchar, "ID" varchar, "IDDETALLE" varchar, "IDDINAMICA" varchar,
    "DESCRIPCION" varchar, "ESTADO" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF "ESTADO" = '1' THEN
        INSERT INTO "PerTipoDefAdicional" ("IdKatios", "Id", "IdDetalle", "Descripcion", "IdDinamica") VALUES ("IDKATIOS", "ID", "IDDETALLE", "DESCRIPCION", "IDDINAMICA")
        ON CONFLICT ("IdKatios", "Id", "IdDetalle") DO UPDATE SET "Descripcion" = EXCLUDED."Descripcion", "IdDinamica" = EXCLUDED."IdDinamica";
    ELSE
        DELETE FROM "PerTipoDefAdicional" WHERE "IdKatios" = "IDKATIOS" AND "Id" = "ID" AND "IdDetalle" = "IDDETALLE";
    END IF;
END $$;

-- ADMIN_GETPERTIPODEF: the company's person types with their details and how many persons hold each.
CREATE OR REPLACE FUNCTION "ADMIN_GETPERTIPODEF"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PERTIPO", xmlattributes(t."Id" AS "Id", t."Descripcion" AS "Tipo",
                      (SELECT count(*) FROM "PerXTipo" x WHERE x."IdKatios" = t."IdKatios" AND x."Id" = t."Id") AS "Personas"),
           (SELECT xmlagg(xmlelement(name "DETALLE", xmlattributes(d."IdDetalle" AS "IdDetalle", d."IdDinamica" AS "IdDinamica", d."Descripcion" AS "Descripcion"))
                   ORDER BY d."IdDetalle")
            FROM "PerTipoDefAdicional" d WHERE d."IdKatios" = t."IdKatios" AND d."Id" = t."Id"))
    FROM "PerTipoDef" t WHERE t."IdKatios" = $1 ORDER BY t."Id"
$$;

-- auTrx: a transaction type of the company created (IDTRX empty: the next four-digit number) or
-- changed; answered with its id as the RESPUESTA's text.
CREATE OR REPLACE FUNCTION "auTrx"("IDKATIOS" varchar, "IDTRX" varchar, "DESCRIPCION" varchar, "CTIVODEFAULT" varchar, "SIGLA" varchar, "TIPO" varchar)
RETURNS xml LANGUAGE sql AS $$
    INSERT INTO "TRX" AS t ("IdKatios", "IdTrx", "Descripcion", "CtivoDefault", "Sigla", "Tipo")
    SELECT $1, coalesce(nullif($2, ''), (SELECT lpad((coalesce(max(x."IdTrx"::integer), 0) + 1)::text, 4, '0') FROM "TRX" x
                                          WHERE x."IdKatios" = $1 AND x."IdTrx" ~ '^[0-9]{4}$')), $3, $4, $5, $6
    ON CONFLICT ("IdKatios", "IdTrx") DO UPDATE SET "Descripcion" = EXCLUDED."Descripcion", "CtivoDefault" = EXCLUDED."CtivoDefault",
        "Sigla" = EXCLUDED."Sigla", "Tipo" = EXCLUDED."Tipo"
    RETURNING xmlelement(name "RESPUESTA", t."IdTrx")
$$;

-- MP_CRUDPoliticaEnc: a policy's heading saved; its conditions are written again after it (numbered
-- from 1 on each save), so the old ones go.
CREATE OR REPLACE PROCEDURE "MP_CRUDPoliticaEnc"("IdLorrinix" varchar, "IdPolitica" varchar, "Descripcion" varchar, "Valor" varchar)
LANGUAGE sql AS $$
    DELETE FROM "MP_PoliticasValores" WHERE "IdKatios" = $1 AND "IdPolitica" = $2;
    DELETE FROM "MP_PoliticasDetalle" WHERE "IdKatios" = $1 AND "IdPolitica" = $2;
    INSERT INTO "MP_Politicas" VALUES ($1, $2, $3, $4)
    ON CONFLICT ("IdKatios", "IdPolitica") DO UPDATE SET "Descripcion" = EXCLUDED."Descripcion", "Valor" = EXCLUDED."Valor";
$$;

-- MP_CRUDPoliticaDetalle: a condition of the policy, on a concept of the company's options with one of
-- its operations; another concept or operation is refused.
CREATE OR REPLACE PROCEDURE "MP_CRUDPoliticaDetalle"("IdLorrinix" varchar, "IdPolitica" varchar, "IdCondicion" varchar, "Concepto" varchar,
    "Descripcion" varchar, "Operacion" varchar, "Valor" varchar)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "MP_OpcionesPoliticas" o WHERE o."IdKatios" = $1 AND o."Concepto" = $4) THEN
        RAISE EXCEPTION 'El concepto % no existe', $4;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "MP_OpcionesPoliticas" o WHERE o."IdKatios" = $1 AND o."Concepto" = $4 AND $6 = ANY (string_to_array(o."Operaciones", ','))) THEN
        RAISE EXCEPTION 'La operacion % no aplica al concepto %', $6, $4;
    END IF;
    INSERT INTO "MP_PoliticasDetalle" VALUES ($1, $2, $3, $4, $5, $6, $7)
    ON CONFLICT ("IdKatios", "IdPolitica", "IdCondicion") DO UPDATE SET "Concepto" = EXCLUDED."Concepto",
        "Descripcion" = EXCLUDED."Descripcion", "Operacion" = EXCLUDED."Operacion", "Valor" = EXCLUDED."Valor";
END $$;

-- MP_CRUDPoliticaDetalleValores: one value of a condition that lists them.
CREATE OR REPLACE PROCEDURE "MP_CRUDPoliticaDetalleValores"("IdLorrinix" varchar, "IdPolitica" varchar, "IdCondicion" varchar, "Valor" varchar)
LANGUAGE sql AS $$
    INSERT INTO "MP_PoliticasValores" VALUES ($1, $2, $3, $4) ON CONFLICT DO NOTHING;
$$;

-- MP_DELPolitica: a policy deleted with its conditions; an unknown one is refused.
CREATE OR REPLACE PROCEDURE "MP_DELPolitica"("IDKATIOS" varchar, "IDPOLITICA" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM "MP_PoliticasValores" WHERE "IdKatios" = $1 AND "IdPolitica" = $2;
    DELETE FROM "MP_PoliticasDetalle" WHERE "IdKatios" = $1 AND "IdPolitica" = $2;
    DELETE FROM "MP_Politicas" WHERE "IdKatios" = $1 AND "IdPolitica" = $2;
    IF NOT FOUND THEN RAISE EXCEPTION 'La politica % no existe', $2; END IF;
END $$;

-- MP_GETPOLITICAS: the company's policies with their conditions and values.
CREATE OR REPLACE FUNCTION "MP_GETPOLITICAS"("IDKATIOS" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "POLITICA", xmlattributes(p."IdPolitica" AS "IdPolitica", p."Descripcion" AS "Descripcion", p."Valor" AS "Valor"),
           (SELECT xmlagg(xmlelement(name "DETALLE", xmlattributes(d."IdCondicion" AS "IdCondicion", d."Concepto" AS "Concepto",
                          d."Descripcion" AS "Descripcion", d."Operacion" AS "Operacion", d."Valor" AS "Valor"),
                          (SELECT xmlagg(xmlelement(name "VALOR", xmlattributes(v."Valor" AS "Valor")) ORDER BY v."Valor") FROM "MP_PoliticasValores" v
                           WHERE v."IdKatios" = d."IdKatios" AND v."IdPolitica" = d."IdPolitica" AND v."IdCondicion" = d."IdCondicion"))
                   ORDER BY d."IdCondicion"::integer)
            FROM "MP_PoliticasDetalle" d WHERE d."IdKatios" = p."IdKatios" AND d."IdPolitica" = p."IdPolitica"))
    FROM "MP_Politicas" p WHERE p."IdKatios" = $1 ORDER BY p."IdPolitica"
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
INSERT INTO "UsuariosSistema" ("IdKatios", "TDoc", "NDoc", "NomPerfil", "Oficina", "Cargo", "Estado", "PerCausales", "PERProcesosExp", "PERDocumentos") VALUES
    ('DEMO', '1', '80000001', 'ADMINISTRADOR', 1, 'Gerente', 1, '1,2,3', '', 'ADMINISTRADOR'),
    ('DEMO', '1', '80000002', 'ASESOR', 1, 'Asesor', 0, '1', 'ASESOR', '')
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

-- Tenant configuration of DEMO: its regions, the offices' levels and products, the linked company,
-- the address mask, the users' offices and the sales agents.
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('DEMO2', 'Empresa Demo Asociada', '900000002', 'sistema')
ON CONFLICT DO NOTHING;
INSERT INTO "KatiosAsociados" ("Origen", "Destino", "CodCtivo") VALUES ('DEMO', 'DEMO2', '4') ON CONFLICT DO NOTHING;
UPDATE "Katios" SET "XMLMascaraDIR" = '<MASCARA><CAMPO Nombre="Via" Valores="Calle,Carrera,Avenida"/><CAMPO Nombre="Numero"/><CAMPO Nombre="Placa"/></MASCARA>'
WHERE "IdKatios" = 'DEMO' AND "XMLMascaraDIR" IS NULL;
INSERT INTO "ClaEmpresas" ("IdKatios", "Nivel1", "Nivel2", "Nivel3", "Descripcion") VALUES
    ('DEMO', '1', '0', '0', 'Region Andina'), ('DEMO', '1', '1', '0', 'Zona Bogota'), ('DEMO', '1', '1', '1', 'Area Centro'),
    ('DEMO', '1', '1', '2', 'Area Norte')
ON CONFLICT DO NOTHING;
UPDATE "Oficinas" SET "Nivel1" = '1', "Nivel2" = '1', "Nivel3" = "OFCodigo"::text, "Productos" = 'LIBRANZA,MICROCREDITO',
    "OFTDocGerente" = '1', "OFNDocGerente" = '80000001'
WHERE "IdKatios" = 'DEMO' AND "OFCodigo" IN (1, 2) AND "Nivel1" IS NULL;
INSERT INTO "OficinasXUsuario" ("IdKatios", "TDoc", "NDoc", "OFCodigo", "Principal") VALUES
    ('DEMO', '1', '80000001', 1, true), ('DEMO', '1', '80000001', 2, false), ('DEMO', '1', '80000002', 1, true)
ON CONFLICT DO NOTHING;
INSERT INTO "Comerciales" ("IdKatios", "TDoc", "NDoc", "codOficina", "Estado", "Cargo", "PComision") VALUES
    ('DEMO', 'CC', '79000001', 1, true, 1, 1.5), ('DEMO', 'CC', '52000002', 2, true, 1, 2), ('DEMO', '1', '80000002', 1, false, 2, 0)
ON CONFLICT DO NOTHING;
INSERT INTO "ProcesosXPerfil" ("IdKatios", "NomPerfil", "IdProceso", "EstOrigen", "SubEstOrigen", "EstDestino", "SubEstDestino", "Accion") VALUES
    ('DEMO', 'ASESOR', 'SOLICITUDES', '', '', 'RADICACION', 'RADICADA', 'CREAR')
ON CONFLICT DO NOTHING;
-- Process monitoring of DEMO: the activities' states and three process instances, one with a reason code.
INSERT INTO "TEstadosXActividad" ("IdKatios", "IDProceso", "Actividad", "Estado", "EstadoGeneral", "CedulasPermisos") VALUES
    ('DEMO', 'SOLICITUDES', 'ESTUDIO', 'RADICACION', 'PROCESO', ''), ('DEMO', 'SOLICITUDES', 'ESTUDIO', 'DESEMBOLSO', 'PROCESO', '80000001'),
    ('DEMO', 'TRAMITE', 'CARTERA', 'VIGENTE', 'PROCESO', '')
ON CONFLICT DO NOTHING;
INSERT INTO "TProcesos" ("IDKatios", "IDProceso", "Ctivo", "Estado", "SubEstado", "EstadoGeneral", "FechaHoraCreacion", "FechaHoraEstado", "TDoc", "NDoc") VALUES
    ('DEMO', 'SOLICITUDES', '900001', 'RADICACION', 'RADICADA', 'PROCESO', '2026-01-10 09:00', '2026-01-10 09:00', 'CC', '79000001'),
    ('DEMO', 'SOLICITUDES', '900002', 'RADICACION', 'RADICADA', 'PROCESO', '2026-01-11 10:00', '2026-01-11 10:00', 'CC', '52000002'),
    ('DEMO', 'SOLICITUDES', '900003', 'DESEMBOLSO', 'PORDESEMBOLSAR', 'PROCESO', '2026-01-12 11:00', '2026-01-13 08:30', 'CC', '79000001')
ON CONFLICT DO NOTHING;
INSERT INTO "CausalesXProceso" ("IdKatios", "CNo", "Ctivo", "CPObservacion") VALUES ('DEMO', 1, '900002', 'Falta desprendible')
ON CONFLICT DO NOTHING;
-- Reports of DEMO: the processes by state (a BI report mailed with its data), its template, the
-- processes as a PDF drawn by a stylesheet from posted XML (RPT-XML: the stylesheet in storage), and
-- the company's HTML templates (XMLDocLocal, JSON).
INSERT INTO "RepSPXReportes" ("IdKatios", "SP", "Descripcion") VALUES ('DEMO', 'REP_PROCESOSXESTADO', 'Procesos por estado')
ON CONFLICT DO NOTHING;
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 702, '2', 'Procesos por estado (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>ProcesosXEstado</ReportName></StiSerializer>')
ON CONFLICT DO NOTHING;
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 705, '3', 'Procesos (xsl)', '/tmp/sistema/files/Docs/DEMO/ReporteProcesos.xsl')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion", "ClaveValid") VALUES ('DEMO', 'RPT-1', 702, 'Procesos por estado', 'REPORTE'),
    ('DEMO', 'RPT-XML', 705, 'Procesos (pdf de xml)', '')
ON CONFLICT DO NOTHING;
INSERT INTO "NotificacionXKatios" VALUES ('DEMO', 1, 'RPT-1', 'BI', 'Procesos por estado', 'Los procesos de un estado', 'REP_PROCESOSXESTADO',
    '<VALIDACIONES ID="CARGA" ENCABEZADO="DATOS"><VALIDACION NOMBRE="Estado" ID="Estado" CAMPO="texto"/></VALIDACIONES>')
ON CONFLICT DO NOTHING;
INSERT INTO "SECProcesosExpXPerfil" VALUES ('DEMO', 'ADMINISTRADOR', 'BI', 1) ON CONFLICT DO NOTHING;
INSERT INTO "ReportesAdic" VALUES ('DEMO', 1, 'RPT-1', 'Area', 'Procesos'), ('DEMO', 1, 'RPT-1', 'Periodicidad', 'Diaria') ON CONFLICT DO NOTHING;
UPDATE "Katios" SET "XMLDocLocal" = '{"plantillas": [{"nombre": "Recibo de pago", "archivo": "ReciboPago.html"}, {"nombre": "Extracto", "archivo": "Extracto.html"}]}'
WHERE "IdKatios" = 'DEMO' AND "XMLDocLocal" IS NULL;
-- DEMO's notices: their transaction, of its own kind.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES ('DEMO', '0903', 'Notificacion', 0, 'NOTIFICACION')
ON CONFLICT DO NOTHING;
-- Staff in/out and authorisations of DEMO: their transactions, named in the company's flows.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES
    ('DEMO', '0910', 'Ingreso de personal', 0, 'PERSONAL'), ('DEMO', '0911', 'Salida de personal', 0, 'PERSONAL'),
    ('DEMO', '0912', 'Autorizacion', 0, 'AUTORIZACION')
ON CONFLICT DO NOTHING;
UPDATE "KatiosAsociados" SET "TrxsPPal" = '<TRXPPAL><TRX TRX="INGRPERSONAL" IDTRX="0910"/><TRX TRX="OUTPERSONAL" IDTRX="0911"/><TRX TRX="AUTH" IDTRX="0912"/></TRXPPAL>'
WHERE "Origen" = 'DEMO' AND "TrxsPPal" IS NULL;
-- The portals of DEMO: two school loans disbursed on different dates, and the catalogues of a sales agent.
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "Producto", "Linea", "FechaDesembolso", "CapitalInicial",
    "SaldoCapital", "ValorCuotaTotal", "IdEstado", "OFCodigo") VALUES
    ('DEMO', 990101, 'CC', '79000001', 'Matricula 2026-1', 'EDUCATIVO', 'MATRICULA', '2026-02-01', 3000000, 2400000, 250000, 'VIGENTE', 1),
    ('DEMO', 990102, 'CC', '52000002', 'Matricula 2026-2', 'EDUCATIVO', 'MATRICULA', '2026-08-01', 1500000, 1500000, 125000, 'VIGENTE', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "CatalogosXComercial" ("IdLorrinix", "Tdoc", "Ndoc", "IdCatalogo", "Nombre") VALUES
    ('DEMO', 'CC', '79000001', 'HOGAR', 'Catalogo Hogar'), ('DEMO', 'CC', '79000001', 'MODA', 'Catalogo Moda'),
    ('DEMO', 'CC', '52000002', 'MODA', 'Catalogo Moda')
ON CONFLICT DO NOTHING;
INSERT INTO "InfoAdicionalxCatalogo" VALUES ('DEMO', 'MODA', 1, 'Talla'), ('DEMO', 'HOGAR', 1, 'Direccion de entrega') ON CONFLICT DO NOTHING;
-- The PQR topics and a frequent question of DEMO, and the kinds of counter its processes number with.
INSERT INTO "OBVANEX_TEMASPQRS" VALUES ('DEMO', 'FACT', 'PQR', 'Facturacion', NULL, 1), ('DEMO', 'SERV', 'PQR', 'Calidad del servicio', NULL, 2),
    ('DEMO', 'FAQ1', 'FAQ', 'Como consulto mi saldo', 'En el portal, en Mis creditos', 1)
ON CONFLICT DO NOTHING;
INSERT INTO "CtivosXFondo" VALUES ('DEMO', 4, 'Procesos', '0', 'PRC', 'PROCESO'), ('DEMO', 6, 'Planes', '0', 'PLN', 'PROCESO') ON CONFLICT DO NOTHING;
-- The changes of an application after its registration that the advisor may make.
INSERT INTO "ProcesosXPerfil" ("IdKatios", "NomPerfil", "IdProceso", "EstOrigen", "SubEstOrigen", "EstDestino", "SubEstDestino", "Accion") VALUES
    ('DEMO', 'ASESOR', 'SOLICITUDES', 'Activo', 'PostRadicacion', 'Activo', 'Digitalizacion', 'ORIGINAR'),
    ('DEMO', 'ASESOR', 'SOLICITUDES', 'Activo', 'PostRadicacion', 'Verificacion', 'Comite', 'COMITE')
ON CONFLICT DO NOTHING;
-- The schools' events (DEMO's scheduled tasks) and two students the demo user invited who have not
-- registered, their fees active (the applications the school charges); the condos' extraordinary fees of unit 990301; two loans referred by the sales agent
-- CC 79000001, with the payments on one.
INSERT INTO "TasksSchedule" ("IdLorrinix", "NombreTarea", "Servicio", "TipoProceso", "Estado", "HoraEjecucion")
SELECT 'DEMO', n, s, 'NOTIFICACION', 1, h FROM (VALUES ('Recordatorio de pension', 'Mensajeria/enviarNotificacion', '07:00'),
    ('Cobro de matriculas', 'Diario/addDiarioNotificacion', '06:00')) v(n, s, h)
WHERE NOT EXISTS (SELECT 1 FROM "TasksSchedule" t WHERE t."IdLorrinix" = 'DEMO' AND t."NombreTarea" = v.n);
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Email", "Celular") VALUES
    ('DEMO', 'TI', '1090001', 'Sofia', 'Perez', 'sofia.perez@demo.example', '3001230001'),
    ('DEMO', 'TI', '1090002', 'Mateo', 'Gomez', 'mateo.gomez@demo.example', '3001230002')
ON CONFLICT DO NOTHING;
INSERT INTO "PContacto" ("IdKatios", "TDoc", "NDoc", "IdContacto", "Tipo", "Nombre", "Valor", "Principal", "FechaCreacion", "Usuario", "Verificacion", "Celular") VALUES
    ('DEMO', 'TI', '1090001', 1, 'CORREO', 'CORREO PRINCIPAL', 'sofia.perez@demo.example', 1, '2026-03-02', '1-80000001', '1', '3001230001'),
    ('DEMO', 'TI', '1090001', 2, 'MOVIL', 'NUMERO PERSONAL', '3001230001', 1, '2026-03-02', '1-80000001', '1', '3001230001'),
    ('DEMO', 'TI', '1090002', 1, 'CORREO', 'CORREO PRINCIPAL', 'mateo.gomez@demo.example', 1, '2026-03-05', '1-80000001', '1', '3001230002')
ON CONFLICT DO NOTHING;
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "Producto", "Linea", "Solicitud", "FechaDesembolso", "CapitalInicial",
    "SaldoCapital", "ValorCuotaTotal", "IdEstado", "OFCodigo") VALUES
    ('DEMO', 990103, 'TI', '1090001', 'Pension 2026-2', 'EDUCATIVO', 'PENSION', '930103', '2026-09-01', 900000, 900000, 150000, 'ACTIVO', 1),
    ('DEMO', 990104, 'TI', '1090002', 'Pension 2026-2', 'EDUCATIVO', 'PENSION', '930104', '2026-09-01', 600000, 600000, 100000, 'ACTIVO', 1)
ON CONFLICT DO NOTHING;
INSERT INTO "PrestamosCargos" ("IdKatios", "IdPrestamo", "TipoCargo", "Nombre", "Descripcion", "Valor", "Orden") VALUES
    ('DEMO', '990301', 'CEX', 'FACHADA', 'Pintura de fachada', 150000, 1), ('DEMO', '990301', 'CEX', 'ASCENSOR', 'Reparacion del ascensor', 90000, 2)
ON CONFLICT DO NOTHING;
-- A second condo project of DEMO with one unit, its monthly fees due from March.
INSERT INTO "Proyectos" ("IdKatios", "IdProceso", "Proyecto", "Descripcion") VALUES ('DEMO', 'GARRIREX', '7002', 'Conjunto Los Pinos') ON CONFLICT DO NOTHING;
INSERT INTO "Prestamos" ("IdKatios", "IdPrestamo", "TDoc", "NDoc", "Descripcion", "FechaInicial", "CapitalInicial", "SaldoCapital", "Plazo",
    "IdEstado", "Producto", "Cpagadas", "Solicitud", "IdProyectoVenta") VALUES
    ('DEMO', 990303, 'CC', '52000002', 'Apartamento 301 Los Pinos', '2026-02-01', 1200000, 1000000, 12, 'VIGENTE', 'ADMINISTRACION', 2, '930303', '7002')
ON CONFLICT DO NOTHING;
INSERT INTO "AmortizacionDesembolso" ("IdKatios", "IdPrestamo", "Cuota", "FechaVencimiento", "CapitalAlVencimiento")
SELECT 'DEMO', 990303, c, date '2026-02-01' + make_interval(months => c), 1200000 - 100000 * c FROM generate_series(1, 12) c
WHERE NOT EXISTS (SELECT 1 FROM "AmortizacionDesembolso" a WHERE a."IdKatios" = 'DEMO' AND a."IdPrestamo" = 990303);
UPDATE "Prestamos" SET "Comercial" = 'CC-79000001' WHERE "IdKatios" = 'DEMO' AND "IdPrestamo" IN (990002, 990004) AND "Comercial" IS NULL;
INSERT INTO "Diario" ("IdKatios", "IdDiario", "FechaEfectiva", "FechaDia", "TDoc", "NDoc", "IdTrx", "Valor", "Cuenta", "Nombre", "Memo", "Ctivo", "CodCtivo") VALUES
    ('DEMO', 9016001, '2026-03-05', '2026-03-05', 'CC', '52000002', '0810', 180000, '990002', 'CC-52000002', 'Pago cuota 1 prestamo 990002', 101, 0),
    ('DEMO', 9016002, '2026-04-05', '2026-04-05', 'CC', '52000002', '0810', 180000, '990002', 'CC-52000002', 'Pago cuota 2 prestamo 990002', 102, 0)
ON CONFLICT DO NOTHING;
-- Their accounting (what a journal entry's reversal undoes): the bank takes the payment, the loan's
-- account its capital and the interest account the rest.
INSERT INTO "Cuentas" ("IdKatios", "IdCuenta", "Categoria", "Nombre", "Saldo", "Numero", "FechaInicial", "SaldoInicial", "Moneda", "Tipo", "UltTasa", "CtaContable", "Estado") VALUES
    ('DEMO', 990002, '1411', 'Libranza Marta Gomez', 2500000, '', '2026-02-01', 2500000, 'COPESO', 'FIJA', 1, '1411', 'Abierta')
ON CONFLICT DO NOTHING;
INSERT INTO "ContaENC" ("IdKatios", "IdEncabezado", "IdDiario", "IdTrx", "Valor", "Saldo", "Referencia", "IdProducto", "CodCtivo", "Ctivo") VALUES
    ('DEMO', 9016001, 9016001, '0810', 180000, 180000, 'Pago cuota 1 prestamo 990002', '990002', 0, 101),
    ('DEMO', 9016002, 9016002, '0810', 180000, 180000, 'Pago cuota 2 prestamo 990002', '990002', 0, 102)
ON CONFLICT DO NOTHING;
INSERT INTO "ContaDetalle" ("IdKatios", "IdEncabezado", "IdDiario", "IdCuenta", "Valor", "Debito", "Credito", "NDocT", "TDocT", "Memo", "NombreCuenta", "CuentaContable", "IDPrestamo")
SELECT 'DEMO', d, d, c, v, greatest(v, 0), greatest(-v, 0), '52000002', 'CC', '', n, k, '0'
FROM (VALUES (1002, 180000, 'Banco Demo Ahorros', '111005'), (990002, -150000, 'Libranza Marta Gomez', '1411'), (1101, -30000, 'Intereses de cartera', '415005')) x(c, v, n, k),
     (VALUES (9016001), (9016002)) e(d)
WHERE NOT EXISTS (SELECT 1 FROM "ContaDetalle" t WHERE t."IdKatios" = 'DEMO' AND t."IdDiario" = e.d);
-- BPM design of DEMO: the transaction a change of a process definition posts, named in the store's
-- flows; the times of the applications' activities and the history of one application.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES ('DEMO', '0920', 'Actualizacion de proceso', 0, 'PROCESO')
ON CONFLICT DO NOTHING;
UPDATE "M3GENERALES" SET "TrxsPPal" = replace("TrxsPPal", '</TRXPPAL>', '<TRX TRX="UPDPROCESO" IDTRX="0920"/></TRXPPAL>')
WHERE "IdLorrinix" = 'DEMO' AND "Nombre" = 'DEFAULT' AND "TrxsPPal" NOT LIKE '%UPDPROCESO%';
INSERT INTO "TActividadesProcesos" ("IDKatios", "IDProceso", "Actividad", "TiempoOK", "TiempoAdvertencia", "Orden") VALUES
    ('DEMO', 'SOLICITUDES', 'RADICADA', 120, 240, 1), ('DEMO', 'SOLICITUDES', 'PORDESEMBOLSAR', 60, 1440, 2)
ON CONFLICT DO NOTHING;
INSERT INTO "TDetalleProcesos" ("IDKatios", "IDProceso", "CTivo", "Estado", "SubEstado", "FechaHoraIni", "FechaHoraFin", "TDoc", "NDoc")
SELECT 'DEMO', 'SOLICITUDES', '900003', e, s, i::timestamp, f::timestamp, 'CC', '79000001'
FROM (VALUES ('RADICACION', 'RADICADA', '2026-01-12 11:00', '2026-01-12 15:30'), ('DESEMBOLSO', 'PORDESEMBOLSAR', '2026-01-13 08:30', '2026-01-13 09:00')) v(e, s, i, f)
WHERE NOT EXISTS (SELECT 1 FROM "TDetalleProcesos" WHERE "IDKatios" = 'DEMO' AND "CTivo" = '900003');
-- The applications assigned to the sales advisor of DEMO.
INSERT INTO "asignaciones" ("IDKatios", "IDProceso", "CTivo", "Fecha", "Estado", "TDoc", "NDoc")
SELECT 'DEMO', 'SOLICITUDES', c, f::timestamp, 'ASIGNADO', '1', '80000002' FROM (VALUES ('900001', '2026-01-10 09:05'), ('900003', '2026-01-12 11:10')) v(c, f)
WHERE NOT EXISTS (SELECT 1 FROM "asignaciones" WHERE "IDKatios" = 'DEMO' AND "NDoc" = '80000002' AND "CTivo" = v.c);
-- The screen texts of DEMO in Spanish and English.
INSERT INTO "DiccionarioIdioma" VALUES ('DEMO', 'ES', 'BTN_GUARDAR', 'Guardar'), ('DEMO', 'ES', 'LBL_CLIENTE', 'Cliente'),
    ('DEMO', 'EN', 'BTN_GUARDAR', 'Save'), ('DEMO', 'EN', 'LBL_CLIENTE', 'Customer')
ON CONFLICT DO NOTHING;
-- A customer of DEMO holds the person type CLIENTE.
INSERT INTO "PerXTipo" ("IdKatios", "TDoc", "NDoc", "Id") VALUES ('DEMO', 'CC', '79000001', 'CLIENTE') ON CONFLICT DO NOTHING;
-- The concepts DEMO's credit policies may use, and the freight of its general price list.
INSERT INTO "MP_OpcionesPoliticas" VALUES ('DEMO', 'EDAD', 'Edad del solicitante', '>=,<=,='), ('DEMO', 'SCORE', 'Puntaje de la central', '>=,<='),
    ('DEMO', 'SECTOR', 'Sector de la pagaduria', 'IN')
ON CONFLICT DO NOTHING;
UPDATE "M3ListaPrecios" SET "FLETE" = true WHERE "IdKatios" = 'DEMO' AND "IDLISTA" = '1';
-- SFD: the application's own company, through which the loan simulator mails its plans
-- (RNMensajeria.enviarMailSimulador); its stylesheet is in storage (pathBase/Docs/SFD).
INSERT INTO "Katios" ("IdKatios", "Empresa", "BaseDatos") VALUES ('SFD', 'Simulador de credito', 'sistema') ON CONFLICT DO NOTHING;
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES ('SFD', '0903', 'Notificacion', 0, 'NOTIFICACION')
ON CONFLICT DO NOTHING;
-- Security admin of DEMO: a second profile of type 1; the application form (300) with its captures, one
-- only in the state RADICACION for the adviser, its financial data and a button; the application's
-- general options (TECFINANZAS); the turns in which LIBRANZA's applications are handed out.
INSERT INTO "Perfiles" ("IdKatios", "NomPerfil", "Nivel", "PaginaHome", "TipoPerfil") VALUES ('DEMO', 'GERENTE', 1, 'home/gerente', '1')
ON CONFLICT DO NOTHING;
INSERT INTO "SECOpciones" ("IdKatios", "IdSec", "Descripcion", "Tipo", "IdPadre", "Aplicacion", "Url", "Orden") VALUES
    ('DEMO', '300', 'Solicitud', 'FORMA', NULL, 'WEB', '/solicitud', 4), ('DEMO', '310', 'Ingresos', 'CAPTURA', '300', 'WEB', NULL, 5),
    ('DEMO', '320', 'Egresos', 'CAPTURA', '300', 'WEB', NULL, 6), ('DEMO', '330', 'Cupo disponible', 'FINANCIERO', '300', 'WEB', NULL, 7),
    ('DEMO', '340', 'Tasa', 'FINANCIERO', '300', 'WEB', NULL, 8), ('DEMO', '350', 'Aprobar', 'BOTON', '300', 'WEB', NULL, 9),
    ('TECFINANZAS', '900', 'Mi cuenta', 'MENU', NULL, 'WEB', '/cuenta', 1), ('TECFINANZAS', '910', 'Cambiar clave', 'MENU', '900', 'WEB', '/cuenta/clave', 2)
ON CONFLICT DO NOTHING;
INSERT INTO "SECOpcionesXPerfil" ("IdKatios", "NomPerfil", "IdSec", "Tipo", "Seleccion", "JAutorizacion") VALUES
    ('DEMO', 'ADMINISTRADOR', '300', 'PROPIO', '1', NULL), ('DEMO', 'ADMINISTRADOR', '310', 'PROPIO', '1', NULL),
    ('DEMO', 'ADMINISTRADOR', '320', 'PROPIO', '1', NULL), ('DEMO', 'ADMINISTRADOR', '330', 'PROPIO', '1', NULL),
    ('DEMO', 'ADMINISTRADOR', '340', 'PROPIO', '1', NULL), ('DEMO', 'ADMINISTRADOR', '350', 'PROPIO', '1', NULL),
    ('DEMO', 'ASESOR', '300', 'PROPIO', '1', NULL), ('DEMO', 'ASESOR', '310', 'PROPIO', '1', NULL),
    ('DEMO', 'ASESOR', '320', 'PROPIO', '1', '{"Estados": ["RADICACION"]}'),
    ('TECFINANZAS', 'ADMINISTRADOR', '900', 'PROPIO', '1', NULL), ('TECFINANZAS', 'ADMINISTRADOR', '910', 'PROPIO', '1', NULL),
    ('TECFINANZAS', 'ASESOR', '900', 'PROPIO', '1', NULL)
ON CONFLICT DO NOTHING;
INSERT INTO "W9TF_ReglasAsignacion" VALUES ('DEMO', 'LIBRANZA', '{"nombre": "SECUENCIA", "index": 0, "orden": ["1-80000001", "1-80000002"]}')
ON CONFLICT DO NOTHING;
-- Tenant configuration of DEMO: the application's own parameters (OBRILIO), the cities' search control,
-- the validations of two changes of the applications' process and the dynamic captures.
INSERT INTO "TBLParametros" ("IdKatios", "Grupo", "Nivel", "Descripcion", "Valor") VALUES
    ('OBRILIO', '1', '1', 'Cedula de ciudadania', 'CC'), ('OBRILIO', '1', '2', 'Cedula de extranjeria', 'CE')
ON CONFLICT DO NOTHING;
INSERT INTO "ControlesBusqueda" VALUES ('DEMO', 'CIUDADES', '11001', 'Bogota'), ('DEMO', 'CIUDADES', '05001', 'Medellin'),
    ('DEMO', 'CIUDADES', '76001', 'Cali'), ('DEMO', 'CIUDADES', '05088', 'Bello')
ON CONFLICT DO NOTHING;
UPDATE "TMatrizProceso" SET "TMPValidaciones" = CASE "EstDestino" WHEN 'DESEMBOLSO' THEN '{"validaciones": [{"campo": "CuentaDesembolso", "regla": "requerido"}]}'
    ELSE '{"validaciones": [{"campo": "Ingresos", "regla": ">0"}]}' END
WHERE "IDKatios" = 'DEMO' AND "IDProceso" = 'SOLICITUDES' AND "EstOrigen" = 'RADICACION' AND "TMPValidaciones" IS NULL;
INSERT INTO "CaptDinamicasXFondo" ("IdKatios", "Tipo", "CDCodigo", "CDNombre", "Orden") VALUES
    ('DEMO', 'FinIng', 'SALARIO', 'Salario', 1), ('DEMO', 'FinIng', 'HONORARIOS', 'Honorarios', 2), ('DEMO', 'FinGas', 'ARRIENDO', 'Arriendo', 3)
ON CONFLICT DO NOTHING;
-- Process records of DEMO: the reports the applications' process exports, for the profiles that run them.
UPDATE "Plantilla" SET "Destino" = 'RPT-1' WHERE "CodPlantilla" = 'EXTRACTOS' AND "Destino" IS NULL;
INSERT INTO "ExportarProceso" ("IdKatios", "ID", "IdProceso", "NombreReporte", "CodPlantilla", "xmlAtributos") VALUES
    ('DEMO', 1, 'SOLICITUDES', 'Extracto de la solicitud', 'EXTRACTOS', '<RESPUESTA><ATRIBUTO ID="Ctivo"/></RESPUESTA>'),
    ('DEMO', 2, 'SOLICITUDES', 'Plan de pagos', 'AMORTIZACIONES', NULL)
ON CONFLICT DO NOTHING;
INSERT INTO "SECProcesosExpXPerfil" ("IdKatios", "NomPerfil", "IdProceso", "IdExportar") VALUES
    ('DEMO', 'ADMINISTRADOR', 'SOLICITUDES', 1), ('DEMO', 'ADMINISTRADOR', 'SOLICITUDES', 2), ('DEMO', 'ASESOR', 'SOLICITUDES', 1)
ON CONFLICT DO NOTHING;
