-- WE8Generales' procedures (servgen). Its tables live in the files of the lower parts that also use
-- them (TBLParametros, UsuariosSistema, Perfiles: db/009_RenveRex.sql).

-- The TCI and GARRIREX logins send the password encrypted by WE8Generales.Encripcion (PrisaDex's
-- AES: key the SHA-256 of the key text, IV its MD5) with the key that RNGeneral writes; it is
-- decrypted here and its digest compared with the stored one (Personas.PERCLVENC).
CREATE EXTENSION IF NOT EXISTS pgcrypto;
CREATE OR REPLACE FUNCTION "fnDigestoClaveEnc"("ClaveEnc" varchar) RETURNS varchar LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
    RETURN "fnDigestoClave"(convert_from(decrypt_iv(decode("ClaveEnc", 'base64'), sha256(convert_to('<ENCRYPTION_KEY>', 'UTF8')),
        decode(md5('<ENCRYPTION_KEY>'), 'hex'), 'aes-cbc/pad:pkcs'), 'UTF8'));
EXCEPTION WHEN OTHERS THEN
    RETURN NULL;
END $$;

-- SP_LoginPersonaConUserNameReglas (persona_IngresoTCI): the system user of the company whose
-- document number or e-mail is the user name: RES Codigo 0 with its TDoc and NDoc when the password
-- is right, 1 for an unknown user, 2 for a wrong password (with the user's TDoc and NDoc).
CREATE OR REPLACE FUNCTION "SP_LoginPersonaConUserNameReglas"("IdLorrinix" varchar, "userName" varchar,
    "ClaveEncIn" varchar, "Ip" varchar DEFAULT NULL)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT CASE WHEN p."NDoc" IS NULL THEN xmlelement(name "RES", xmlattributes(1 AS "Codigo", 'Usuario no existe o inactivo' AS "Descripcion"))
                ELSE xmlelement(name "RES", xmlattributes(CASE WHEN p."PERCLVENC" = "fnDigestoClaveEnc"($3) THEN 0 ELSE 2 END AS "Codigo",
                     CASE WHEN p."PERCLVENC" = "fnDigestoClaveEnc"($3) THEN 'Ingreso exitoso' ELSE 'Usuario o clave incorrectos' END AS "Descripcion",
                     p."TDoc" AS "TDoc", p."NDoc" AS "NDoc")) END
    FROM (SELECT 1) x
    LEFT JOIN LATERAL (SELECT p.* FROM "Personas" p JOIN "UsuariosSistema" u ON u."IdKatios" = p."IdKatios" AND u."TDoc" = p."TDoc"
                       AND u."NDoc" = p."NDoc" AND u."Estado" = 1
                       WHERE (p."IdKatios" = $1 OR $1 IS NULL) AND (p."NDoc" = $2 OR lower(p."Email") = lower($2)) LIMIT 1) p ON true
$$;

-- SP_LoginPersonaConUserNameReglasSinIdLorrinix (persona_IngresoGARRIREX): the same, in any company.
CREATE OR REPLACE FUNCTION "SP_LoginPersonaConUserNameReglasSinIdLorrinix"("userName" varchar, "ClaveEncIn" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT * FROM "SP_LoginPersonaConUserNameReglas"(NULL, $1, $2)
$$;

-- get_AllUsuarioSistemaSinIdLorrinix: the person's system users in every company, as USU elements.
CREATE OR REPLACE FUNCTION "get_AllUsuarioSistemaSinIdLorrinix"("TDOC" varchar, "Ndoc" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT s FROM "UsuariosSistema" u, "SP_GetUsuarioSistema"(u."IdKatios", u."TDoc", u."NDoc") s
    WHERE u."TDoc" = $1 AND u."NDoc" = $2 ORDER BY u."IdKatios"
$$;

-- HuellasPersona: the fingerprint template enrolled for a person (RNGeneral.EnrolarPersona); the
-- reader's side compares a new capture with the one SP_ValidarHuella gives back.
CREATE TABLE IF NOT EXISTS "HuellasPersona" (
    "IdKatios"  varchar(20) NOT NULL,
    "TDoc"      varchar(5)  NOT NULL,
    "NDoc"      varchar(30) NOT NULL,
    "Huella"    text        NOT NULL,
    "Fecha"     timestamp   DEFAULT now(),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- SP_EnrolarPersona: keeps the person's template (again on a new enrolment); an unknown person is refused.
CREATE OR REPLACE PROCEDURE "SP_EnrolarPersona"("IdLorrinix" varchar, "TDoc" varchar, "NDoc" varchar, "Huella" text)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = $1 AND p."TDoc" = $2 AND p."NDoc" = $3) THEN
        RAISE EXCEPTION 'La persona %-% no existe', $2, $3;
    END IF;
    INSERT INTO "HuellasPersona" ("IdKatios", "TDoc", "NDoc", "Huella") VALUES ($1, $2, $3, $4)
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET "Huella" = EXCLUDED."Huella", "Fecha" = now();
END $$;

-- SP_ValidarHuella: the template enrolled for the document number, as HUELLA.
CREATE OR REPLACE FUNCTION "SP_ValidarHuella"("IdLorrinix" varchar, "NDoc" varchar)
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "HUELLA", xmlattributes(h."TDoc" AS "TDoc", h."NDoc" AS "NDoc", p."Nombres" AS "Nombres",
                      to_char(h."Fecha", 'YYYY-MM-DD"T"HH24:MI:SS') AS "Fecha"), h."Huella")
    FROM "HuellasPersona" h JOIN "Personas" p ON p."IdKatios" = h."IdKatios" AND p."TDoc" = h."TDoc" AND p."NDoc" = h."NDoc"
    WHERE h."IdKatios" = $1 AND h."NDoc" = $2
$$;

-- SP_ConsultListEnc (RNGeneral.fleteDet, ServGenerales' conFlete): a price list's heading as one JSON
-- object, with FLETE (whether its sales pay freight). The code names no company: the list is taken by
-- its id among the companies that this database holds.
CREATE OR REPLACE FUNCTION "SP_ConsultListEnc"("IDLista" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_build_object('IDLista', l."IDLISTA", 'Nombre', l."Nombre", 'FLETE', l."FLETE")::text
    FROM "M3ListaPrecios" l WHERE l."IDLISTA" = $1 ORDER BY l."IdKatios" LIMIT 1
$$;

-- SP_ADDMODLP (RNGeneral.ADDMODLP, ServGenerales' updateLP): an item's price in a list, added or changed;
-- a list or an item that the list's company lacks is refused.
CREATE OR REPLACE PROCEDURE "SP_ADDMODLP"("IDLista" varchar, "SKU" varchar, "PRECIO" double precision)
LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE k varchar;
BEGIN
    SELECT l."IdKatios" INTO k FROM "M3ListaPrecios" l WHERE l."IDLISTA" = $1 ORDER BY l."IdKatios" LIMIT 1;
    IF k IS NULL THEN RAISE EXCEPTION 'La lista de precios % no existe', $1; END IF;
    IF NOT EXISTS (SELECT 1 FROM "M3PRDGENERAL" g WHERE g."IdKatios" = k AND g."SKU" = $2) THEN
        RAISE EXCEPTION 'El producto % no existe', $2;
    END IF;
    INSERT INTO "M3PRDLISTA" ("IdKatios", "IDLISTA", "SKU", "Lote", "PRECIO") VALUES (k, $1, $2, '1', $3)
    ON CONFLICT ("IdKatios", "IDLISTA", "SKU", "Lote") DO UPDATE SET "PRECIO" = EXCLUDED."PRECIO";
END $$;
