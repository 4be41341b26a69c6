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

-- CambioEmpresa: how the company's records move to another company (RNGeneral.cambiarEmpresa): a
-- CAMBIOEMPRESA document whose TablasInsert/INSERT/TABLA rows name, by kind of record (TIPO), each
-- table (ID) with the columns copied, those given the new values (REEMPLAZAR) and the checks that
-- the record is not there yet (VALIDACION, column-XPath in the record); SP_GETCAMBIOEMPRESA gives it.
CREATE TABLE IF NOT EXISTS "CambioEmpresa" (
    "IdKatios"      varchar(20) PRIMARY KEY,
    "XMLCambio"     text        NOT NULL
);
CREATE OR REPLACE FUNCTION "SP_GETCAMBIOEMPRESA"("IDLorrinix" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT c."XMLCambio"::xml FROM "CambioEmpresa" c WHERE c."IdKatios" = $1
$$;

-- SP_ViewRoleDet (RNGeneral.roleDetail, ServGenerales' detRol): the system user's role in the company ID
-- (one of those GetAllUsuarioSistema lists), its profile with the options it holds, as one JSON object;
-- none when the person is no user of that company.
CREATE OR REPLACE FUNCTION "SP_ViewRoleDet"("TDoc" varchar, "NDoc" varchar, "ID" varchar)
RETURNS SETOF text LANGUAGE sql STABLE AS $$
    SELECT json_build_object('IdKatios', u."IdKatios", 'TDoc', u."TDoc", 'NDoc', u."NDoc", 'Nombres', p."Nombres", 'NomPerfil', u."NomPerfil",
               'TipoPerfil', f."TipoPerfil", 'Nivel', f."Nivel", 'PaginaHome', f."PaginaHome", 'Cargo', u."Cargo", 'Estado', u."Estado",
               'Opciones', (SELECT json_agg(json_build_object('IdSec', o."IdSec", 'Descripcion', o."Descripcion", 'Tipo', o."Tipo",
                                            'Seleccion', x."Seleccion") ORDER BY o."Orden", o."IdSec")
                            FROM "SECOpcionesXPerfil" x JOIN "SECOpciones" o ON o."IdKatios" = x."IdKatios" AND o."IdSec" = x."IdSec"
                            WHERE x."IdKatios" = u."IdKatios" AND x."NomPerfil" = u."NomPerfil"))::text
    FROM "UsuariosSistema" u
    JOIN "Personas" p ON p."IdKatios" = u."IdKatios" AND p."TDoc" = u."TDoc" AND p."NDoc" = u."NDoc"
    LEFT JOIN "Perfiles" f ON f."IdKatios" = u."IdKatios" AND f."NomPerfil" = u."NomPerfil"
    WHERE u."IdKatios" = $3 AND u."TDoc" = $1 AND u."NDoc" = $2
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

-- ESK_GETDIARIO (RNDiario.getDiarioESK, ServGenerales' Diario/getDiarioESK): the journal's entries on a
-- loan (its account), the newest first.
CREATE OR REPLACE FUNCTION "ESK_GETDIARIO"("IDKATIOS" varchar, "IDPRESTAMO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DIARIO", xmlattributes(d."IdDiario" AS "IdDiario", to_char(d."FechaEfectiva", 'YYYY-MM-DD') AS "Fecha", d."IdTrx" AS "IdTrx",
                      t."Descripcion" AS "Transaccion", d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", d."Valor" AS "Valor", d."Memo" AS "Memo"))
    FROM "Diario" d LEFT JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx"
    WHERE d."IdKatios" = $1 AND d."Cuenta" = $2 ORDER BY d."IdDiario" DESC
$$;

-- GET_DIARIOTCI (RNDiario.getDiarioTCI, ServGenerales' Diario/getDiarioTCI): the person's entries whose
-- account is the text searched or whose memo holds it, the newest first.
CREATE OR REPLACE FUNCTION "GET_DIARIOTCI"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "IDPRESTAMO" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DIARIO", xmlattributes(d."IdDiario" AS "IdDiario", to_char(d."FechaEfectiva", 'YYYY-MM-DD') AS "Fecha", d."IdTrx" AS "IdTrx",
                      t."Descripcion" AS "Transaccion", d."Cuenta" AS "Cuenta", d."Valor" AS "Valor", d."Memo" AS "Memo"))
    FROM "Diario" d LEFT JOIN "TRX" t ON t."IdKatios" = d."IdKatios" AND t."IdTrx" = d."IdTrx"
    WHERE d."IdKatios" = $1 AND d."TDoc" = $2 AND d."NDoc" = $3 AND (d."Cuenta" = $4 OR d."Memo" ILIKE '%' || $4 || '%')
    ORDER BY d."IdDiario" DESC
$$;

-- GET_FEADICIONALESDIARIO (RNDiario.GetFeAdicionalesDiario, M3's FacturaEMX: the UUID of a ticket's
-- e-invoice): the additional data of the journal entry of the M3 process IDM3.
CREATE OR REPLACE FUNCTION "GET_FEADICIONALESDIARIO"("IDKATIOS" varchar, "IDM3" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "DiarioAdicionales", xmlattributes(a."IdDiario" AS "IdDiario", a."Atributo" AS "Atributo", a."Valor" AS "Valor"))
    FROM "DiarioAdicionales" a JOIN "M3Procesos" p ON p."IdKatios" = a."IdKatios" AND p."IDDiario" = a."IdDiario"
    WHERE a."IdKatios" = $1 AND p."IdM3" = $2 ORDER BY a."Atributo"
$$;

-- M3_GETEMAILMOTOR3 (RNGeneral.GetEmailMotorM3, a notification of the M3 engine): the e-mail of the
-- person of the M3 process, from its contacts or its own row.
CREATE OR REPLACE FUNCTION "M3_GETEMAILMOTOR3"("IDKATIOS" varchar, "IDM3" varchar, "IDPROCESO" varchar)
RETURNS SETOF varchar LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT c."Valor" FROM "PContacto" c WHERE c."IdKatios" = n."IdKatios" AND c."TDoc" = n."TDoc" AND c."NDoc" = n."NDoc"
                     AND c."Tipo" = 'CORREO' ORDER BY c."Principal" DESC, c."IdContacto" LIMIT 1), n."Email")::varchar
    FROM "M3Procesos" p JOIN "Personas" n ON n."IdKatios" = p."IdKatios" AND n."TDoc" = p."TDoc" AND n."NDoc" = p."NDoc"
    WHERE p."IdKatios" = $1 AND p."IdM3" = $2 AND p."TMIdProceso" = $3
$$;

-- DEMO moves an application (its record and its process) to another company under a new number.
INSERT INTO "CambioEmpresa" VALUES ('DEMO', '<CAMBIOEMPRESA><TablasInsert><INSERT>'
    || '<TABLA TIPO="SOLICITUD" ID="SolicitudesxFondo" COLUMNAS="IDKATIOS,IDSOLICITUD,Fecha,Valor,Plazo,ValorCuota,Interes,Producto,TDoc,NDoc,Descripcion,Comercial" REEMPLAZAR="IDKATIOS,IDSOLICITUD" VALIDACION="IdSolicitud-SolicitudesxFondo/@IdSolicitud"/>'
    || '<TABLA TIPO="SOLICITUD" ID="TProcesos" COLUMNAS="IDKATIOS,IDProceso,CTIVO,Estado,SubEstado,EstadoGeneral,FechaHoraCreacion,FechaHoraEstado,TDoc,NDoc" REEMPLAZAR="IDKATIOS,CTIVO" VALIDACION="Ctivo-SolicitudesxFondo/@IdSolicitud"/>'
    || '</INSERT></TablasInsert></CAMBIOEMPRESA>')
ON CONFLICT DO NOTHING;

-- GET_DETALLECUENTA (Cuentas.getDetalleCuenta, exportarDetalleCuenta's CSV lines): the journal's postings
-- on an account of the company, one C1 a line, oldest first.
CREATE OR REPLACE FUNCTION "GET_DETALLECUENTA"("IDKATIOS" varchar, "IDCUENTA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "C1", xmlattributes(d."IdDiario" AS "IdDiario", to_char(x."FechaEfectiva", 'YYYY-MM-DD') AS "Fecha", x."IdTrx" AS "IdTrx",
                      coalesce(x."Memo", '') AS "Memo", d."Debito" AS "Debito", d."Credito" AS "Credito"))
    FROM "Detalle" d JOIN "Diario" x ON x."IdKatios" = d."IdKatios" AND x."IdDiario" = d."IdDiario"
    WHERE d."IdKatios" = $1 AND d."IdCuenta"::text = $2 ORDER BY x."FechaEfectiva", d."IdDiario"
$$;

-- GET_INFOCUENTA (Cuentas.getInfoCuenta): the account's heading and balance.
CREATE OR REPLACE FUNCTION "GET_INFOCUENTA"("IDKATIOS" varchar, "IDCUENTA" varchar)
RETURNS SETOF xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Cuentas", xmlattributes(c."IdCuenta" AS "IdCuenta", c."Nombre" AS "Nombre", c."CtaContable" AS "CtaContable",
                      c."Categoria" AS "Categoria", c."Saldo" AS "Saldo", c."Estado" AS "Estado"))
    FROM "Cuentas" c WHERE c."IdKatios" = $1 AND c."IdCuenta"::text = $2
$$;
