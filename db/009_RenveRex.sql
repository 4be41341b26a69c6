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
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- Perfiles: the company's profiles (WE8Generales Perfil, RenveRex Personas.Lista).
CREATE TABLE IF NOT EXISTS "Perfiles" (
    "IdKatios"      varchar(20) NOT NULL,
    "NomPerfil"     varchar(50) NOT NULL,
    "Nivel"         integer     DEFAULT 1,
    "PaginaHome"    varchar(200),
    "TipoPerfil"    varchar(20),
    "IdLorrinix"    varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "NomPerfil")
);

-- TBLParametros: the parameter lists of each company by group (WE8Generales TblParametros,
-- RenveRex FRNKatios); the rows of the company TECFINANZAS are the application's own.
CREATE TABLE IF NOT EXISTS "TBLParametros" (
    "IdKatios"      varchar(20)  NOT NULL,
    "Grupo"         varchar(20)  NOT NULL,
    "Nivel"         varchar(20)  NOT NULL,
    "Descripcion"   varchar(200),
    "Valor"         varchar(500),
    "IdLorrinix"    varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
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
