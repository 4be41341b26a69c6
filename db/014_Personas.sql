-- Personas (014): the procedures that only Personas calls, over the persons' tables of
-- db/009_RenveRex.sql, then the Personas-only tables and the demo rows.

-- Work shifts (RNJornadas.udpjornadas writes them with plain INSERTs): the shift, each worker's
-- hours split into classes (HL ordinary, HED/HEN day and night overtime, RN night surcharge, and
-- their holiday forms FHL, FHED, FHEN, FRN) and the clock entries they came from.
CREATE TABLE IF NOT EXISTS "jornadaenc" (
    "idkatios"  varchar(20) NOT NULL,
    "idjornada" varchar(30) NOT NULL,
    "fhinicio"  timestamp,
    "fhfin"     timestamp,
    "rol"       varchar(50),
    PRIMARY KEY ("idkatios", "idjornada")
);

CREATE TABLE IF NOT EXISTS "jornadaper" (
    "idkatios"  varchar(20) NOT NULL,
    "idjornada" varchar(30) NOT NULL,
    "tdoc"      varchar(5)  NOT NULL,
    "ndoc"      varchar(30) NOT NULL,
    "HL"        numeric(9,2) DEFAULT 0,
    "RN"        numeric(9,2) DEFAULT 0,
    "HED"       numeric(9,2) DEFAULT 0,
    "HEN"       numeric(9,2) DEFAULT 0,
    "FRN"       numeric(9,2) DEFAULT 0,
    "FHED"      numeric(9,2) DEFAULT 0,
    "FHL"       numeric(9,2) DEFAULT 0,
    "FHEN"      numeric(9,2) DEFAULT 0,
    PRIMARY KEY ("idkatios", "idjornada", "tdoc", "ndoc")
);

CREATE TABLE IF NOT EXISTS "jornadaperdet" (
    "idkatios"      varchar(20) NOT NULL,
    "idjornada"     varchar(30) NOT NULL,
    "tdoc"          varchar(5)  NOT NULL,
    "ndoc"          varchar(30) NOT NULL,
    "fhentrada"     timestamp,
    "fhsalida"      timestamp,
    "tiempo"        varchar(20),
    "observaciones" varchar(500)
);

-- KatiosConfiguracion: the company's options that Personas reads; PERSONAGLOBAL 1 makes the persons
-- kept under IdKatios 'NOAPLICA' count as the company's own (validarCamposPersonas).
CREATE TABLE IF NOT EXISTS "KatiosConfiguracion" (
    "IdKatios"      varchar(20) PRIMARY KEY,
    "PERSONAGLOBAL" integer DEFAULT 0
);

-- PFacturaE: a person's e-invoice data (SP_AUPFacturaE, from add_persona_valmebex): the RFC, the use of
-- CFDI and the e-mail the invoices go to; GET_NombrePersonaRFC finds the person by its RFC.
CREATE TABLE IF NOT EXISTS "PFacturaE" (
    "IdKatios" varchar(20) NOT NULL,
    "TDoc"     varchar(5)  NOT NULL,
    "NDoc"     varchar(30) NOT NULL,
    "RFC"      varchar(20) NOT NULL,
    "UsoCFDI"  varchar(10),
    "Email"    varchar(150),
    "Fecha"    timestamp DEFAULT now(),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc")
);

-- The catalogues each sales agent sells (CatalogosXComercial) and the agent's values of the extra
-- data each asks (CatalogosXComercialAdicionales; the data is ServGenerales' InfoAdicionalxCatalogo),
-- saved by SP_AUCATALOGOS and read by ServGenerales' catalogue portal (RNTCI).
CREATE TABLE IF NOT EXISTS "CatalogosXComercial" (
    "IdLorrinix"    varchar(20)  NOT NULL,
    "Tdoc"          varchar(5)   NOT NULL,
    "Ndoc"          varchar(30)  NOT NULL,
    "IdCatalogo"    varchar(20)  NOT NULL,
    "Nombre"        varchar(100) NOT NULL,
    "Fecha"         timestamp    DEFAULT now(),
    PRIMARY KEY ("IdLorrinix", "Tdoc", "Ndoc", "IdCatalogo")
);
CREATE TABLE IF NOT EXISTS "CatalogosXComercialAdicionales" (
    "IdLorrinix"    varchar(20)  NOT NULL,
    "Tdoc"          varchar(5)   NOT NULL,
    "NDoc"          varchar(30)  NOT NULL,
    "IdCatalogo"    varchar(20)  NOT NULL,
    "IdAdicional"   integer      NOT NULL,
    "Valor"         varchar(200),
    PRIMARY KEY ("IdLorrinix", "Tdoc", "NDoc", "IdCatalogo", "IdAdicional")
);

-- The values a person gave to the company's captures (RNPersona.RegistrarCapturasPersonas).
CREATE TABLE IF NOT EXISTS "CapturasDPersonas" (
    "IdKatios"      varchar(20)  NOT NULL,
    "TDoc"          varchar(5)   NOT NULL,
    "NDoc"          varchar(30)  NOT NULL,
    "IdCaptura"     varchar(50)  NOT NULL,
    "Valor"         text,
    "Fecha"         timestamp    DEFAULT now(),
    PRIMARY KEY ("IdKatios", "TDoc", "NDoc", "IdCaptura")
);

-- SP_ADDCapturasDPersonas (caller: RegistrarCapturasPersonas): a person's value of one capture, kept or replaced.
CREATE OR REPLACE FUNCTION "SP_ADDCapturasDPersonas"("IdLorrinix" varchar, "TDoc" varchar, "NDoc" varchar, "IdCaptura" varchar, "Valor" varchar)
RETURNS xml LANGUAGE sql AS $$
    INSERT INTO "CapturasDPersonas" AS c ("IdKatios", "TDoc", "NDoc", "IdCaptura", "Valor") VALUES ($1, $2, $3, $4, $5)
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "IdCaptura") DO UPDATE SET "Valor" = EXCLUDED."Valor", "Fecha" = now()
    RETURNING xmlelement(name "RESPUESTA", xmlelement(name "ERROR", 0), xmlelement(name "IdCaptura", c."IdCaptura"))
$$;

-- SP_AUDetalleAsociados (caller: RNPersonas.addDetalleAsociado): the person's associate row of that type
-- (RenveRex's DetalleAsociados), inserted or updated; answers its key.
CREATE OR REPLACE FUNCTION "SP_AUDetalleAsociados"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPOASOCIADO" varchar,
    "DN1" numeric, "DN2" numeric, "DN3" numeric, "DN4" numeric, "DN5" numeric, "DS1" varchar, "DS2" varchar, "DS3" varchar, "DS4" varchar, "DS5" varchar,
    "ESTADO" integer, "ADICIONALES" varchar)
RETURNS xml LANGUAGE sql AS $$
    INSERT INTO "DetalleAsociados" AS d VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16)
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "TipoAsociado") DO UPDATE SET "DN1" = EXCLUDED."DN1", "DN2" = EXCLUDED."DN2", "DN3" = EXCLUDED."DN3",
        "DN4" = EXCLUDED."DN4", "DN5" = EXCLUDED."DN5", "DS1" = EXCLUDED."DS1", "DS2" = EXCLUDED."DS2", "DS3" = EXCLUDED."DS3", "DS4" = EXCLUDED."DS4",
        "DS5" = EXCLUDED."DS5", "Estado" = EXCLUDED."Estado", "Adicionales" = EXCLUDED."Adicionales"
    RETURNING xmlelement(name "RESPUESTA", xmlelement(name "ERROR", 0), xmlelement(name "DESCRIPCION", ''),
        xmlelement(name "ASOCIADO", xmlattributes(d."TDoc" AS "TDoc", d."NDoc" AS "NDoc", d."TipoAsociado" AS "TipoAsociado")))
$$;

-- SP_AUPersonas (caller: RNPersona.auPersonaTrx): the person's row, inserted or updated. @CLAVE is
-- the one-way password, kept in PERCLVENC where the logins compare it; an empty one sets none (NULL) or
-- keeps the stored one. A password of the person's own (not the document's last four that the callers
-- give one who has none, as an invitation does) dates it in PERCLVFECHA: the person has registered.
CREATE OR REPLACE PROCEDURE "SP_AUPersonas"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar,
    "NOMBRES" varchar DEFAULT NULL, "APELLIDOS" varchar DEFAULT NULL, "CELULAR" varchar DEFAULT NULL,
    "TIPOPERSONA" varchar DEFAULT NULL, "IDKEY" varchar DEFAULT NULL, "CIUDOC" varchar DEFAULT NULL,
    "EMAIL" varchar DEFAULT NULL, "CLAVE" varchar DEFAULT NULL, "NOMBRECORTO" varchar DEFAULT NULL,
    "IDTERCERO" varchar DEFAULT NULL, "PERCodigoLector" varchar DEFAULT NULL,
    "PERFechaExpedicion" varchar DEFAULT NULL, "ESTADO" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(trim("NDOC"), '') = '' OR coalesce(trim("TDOC"), '') = '' THEN
        RAISE EXCEPTION 'El tipo y el numero de documento son obligatorios';
    END IF;
    INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Celular", "TipoPersona", "IdKey",
        "CiuDoc", "Email", "PERCLVENC", "PERCLVFECHA", "NOMBRECORTO", "IdTercero", "PERCodigoLector", "PERFechaExpedicion", "Estado")
    VALUES ("IDKATIOS", "TDOC", "NDOC", trim("NOMBRES"), trim("APELLIDOS"), "CELULAR", "TIPOPERSONA", "IDKEY", "CIUDOC",
        "EMAIL", nullif("CLAVE", ''), CASE WHEN nullif("CLAVE", '') <> "fnDigestoClave"(right(trim("TDOC" || "NDOC"), 4)) THEN now() END,
        "NOMBRECORTO", "IDTERCERO", "PERCodigoLector", "PERFechaExpedicion", coalesce("ESTADO", '1'))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET
        "Nombres" = EXCLUDED."Nombres", "Apellidos" = EXCLUDED."Apellidos", "Celular" = EXCLUDED."Celular",
        "TipoPersona" = EXCLUDED."TipoPersona", "IdKey" = coalesce(nullif(EXCLUDED."IdKey", ''), "Personas"."IdKey"),
        "CiuDoc" = EXCLUDED."CiuDoc", "Email" = EXCLUDED."Email",
        "PERCLVENC" = coalesce(EXCLUDED."PERCLVENC", "Personas"."PERCLVENC"), "PERCLVFECHA" = coalesce(EXCLUDED."PERCLVFECHA", "Personas"."PERCLVFECHA"),
        "NOMBRECORTO" = EXCLUDED."NOMBRECORTO", "IdTercero" = EXCLUDED."IdTercero",
        "PERCodigoLector" = EXCLUDED."PERCodigoLector", "PERFechaExpedicion" = EXCLUDED."PERFechaExpedicion",
        "Estado" = EXCLUDED."Estado";
END $$;

-- SP_AddPOcupacion / SP_AddPFinancieros (callers: addPOcupacionTrx, addPFinancierosTrx): the
-- person's occupation (education level) and its financial row.
CREATE OR REPLACE PROCEDURE "SP_AddPOcupacion"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "NIVELEDUCACION" varchar DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO "POcupacion" ("IdKatios", "TDoc", "NDoc", "NivelEducacion") VALUES ("IDKATIOS", "TDOC", "NDOC", "NIVELEDUCACION")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET "NivelEducacion" = EXCLUDED."NivelEducacion";
$$;

CREATE OR REPLACE PROCEDURE "SP_AddPFinancieros"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
LANGUAGE sql AS $$
    INSERT INTO "PFinancieros" ("IdKatios", "TDoc", "NDoc") VALUES ("IDKATIOS", "TDOC", "NDOC")
    ON CONFLICT DO NOTHING;
$$;

-- add_perXTipo / au_perXTipoAdicional (callers: addPerXTipo, addPerXTipoAdicional): a type held by
-- the person, with its owner, and one value of the type's extra fields.
CREATE OR REPLACE PROCEDURE "add_perXTipo"("ID_LORRINIX" varchar, "TDOC" varchar, "NDOC" varchar, "ID" varchar,
    "NdocOwner" varchar DEFAULT NULL, "TdocOwner" varchar DEFAULT NULL, "IDUbicacionOwner" varchar DEFAULT NULL)
LANGUAGE sql AS $$
    INSERT INTO "PerXTipo" ("IdKatios", "TDoc", "NDoc", "Id", "NdocOwner", "TdocOwner", "IDUbicacionOwner")
    VALUES ("ID_LORRINIX", "TDOC", "NDOC", "ID", "NdocOwner", "TdocOwner", "IDUbicacionOwner")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "Id") DO UPDATE SET "NdocOwner" = EXCLUDED."NdocOwner",
        "TdocOwner" = EXCLUDED."TdocOwner", "IDUbicacionOwner" = EXCLUDED."IDUbicacionOwner";
$$;

CREATE OR REPLACE PROCEDURE "au_perXTipoAdicional"("ID_LORRINIX" varchar, "TDOC" varchar, "NDOC" varchar, "ID" varchar,
    "IDDETALLE" varchar, "VALOR" varchar)
LANGUAGE sql AS $$
    INSERT INTO "PerXTipoAdicionales" ("IdKatios", "TDoc", "NDoc", "Id", "IdDetalle", "Valor")
    VALUES ("ID_LORRINIX", "TDOC", "NDOC", "ID", "IDDETALLE", "VALOR")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "Id", "IdDetalle") DO UPDATE SET "Valor" = EXCLUDED."Valor";
$$;

-- SP_AUPContactoV2 (caller: auPContactoTrx): saves a contact, or deletes it with @DELETE = 1. A new
-- contact (@IDCONTACTO 0) of a type and value the person already has updates that one; else it
-- takes the person's next IdContacto. The contact keeps the person's mobile (Celular) as it is saved.
CREATE OR REPLACE PROCEDURE "SP_AUPContactoV2"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "Tipo" varchar,
    "Nombre" varchar, "Pais" varchar, "CodArea" varchar, "Valor" varchar, "Valor2" varchar, "Principal" integer,
    "FechaCreacion" date, "FechaAct" date, "Usuario" varchar, "Verificacion" varchar, "IdKey" varchar,
    "IDCONTACTO" integer DEFAULT 0, "DELETE" integer DEFAULT 0)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE iId integer := coalesce("IDCONTACTO", 0);
BEGIN
    IF coalesce("DELETE", 0) = 1 THEN
        DELETE FROM "PContacto" c WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC" AND c."IdContacto" = iId;
        IF NOT FOUND THEN RAISE EXCEPTION 'El contacto % no existe', iId; END IF;
        RETURN;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    IF iId = 0 THEN
        SELECT c."IdContacto" INTO iId FROM "PContacto" c WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC"
            AND c."NDoc" = "NDOC" AND c."Tipo" = "Tipo" AND c."Valor" = "Valor";
        IF iId IS NULL THEN
            SELECT coalesce(max(c."IdContacto"), 0) + 1 INTO iId FROM "PContacto" c
            WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC";
        END IF;
    END IF;
    INSERT INTO "PContacto" AS c ("IdKatios", "TDoc", "NDoc", "IdContacto", "Tipo", "Nombre", "Pais", "CodArea", "Valor",
        "Valor2", "Principal", "FechaCreacion", "FechaAct", "Usuario", "Verificacion", "IdKey", "Celular")
    VALUES ("IDKATIOS", "TDOC", "NDOC", iId, "Tipo", "Nombre", "Pais", "CodArea", "Valor", "Valor2", "Principal",
        "FechaCreacion", "FechaAct", "Usuario", "Verificacion", "IdKey", (SELECT p."Celular" FROM "Personas" p
        WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC"))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "IdContacto") DO UPDATE SET "Tipo" = EXCLUDED."Tipo",
        "Nombre" = EXCLUDED."Nombre", "Pais" = EXCLUDED."Pais", "CodArea" = EXCLUDED."CodArea", "Valor" = EXCLUDED."Valor",
        "Valor2" = EXCLUDED."Valor2", "Principal" = EXCLUDED."Principal", "FechaAct" = EXCLUDED."FechaAct",
        "Usuario" = EXCLUDED."Usuario", "Verificacion" = EXCLUDED."Verificacion", "IdKey" = EXCLUDED."IdKey",
        "Celular" = EXCLUDED."Celular";
END $$;

-- ADDPCONTACTOEMAIL (caller: addPContactoEmail): one more e-mail of the person.
CREATE OR REPLACE PROCEDURE "ADDPCONTACTOEMAIL"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "Valor" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce("Valor", '') NOT LIKE '%@%' THEN RAISE EXCEPTION 'Correo no valido: %', "Valor"; END IF;
    CALL "SP_AUPContactoV2"("IDKATIOS", "TDOC", "NDOC", 'CORREO', 'CORREO ADICIONAL', '', '', "Valor", '', 0,
        current_date, current_date, "TDOC" || '-' || "NDOC", '0', '', 0, 0);
END $$;

-- The contacts as the PContacto model reads them (PRS_GetPContactoByTipo and others).
CREATE OR REPLACE FUNCTION "PER_PContactoXml"(c "PContacto") RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PContacto", xmlattributes(c."IdKatios" AS "IdLorrinix", c."TDoc" AS "TDoc", c."NDoc" AS "NDoc",
        c."Tipo" AS "Tipo", c."Nombre" AS "Nombre", c."Pais" AS "Pais", c."CodArea" AS "CodArea", c."Valor" AS "Valor",
        c."Valor2" AS "Valor2", c."Principal" AS "Principal", c."Verificacion" AS "Verificacion", c."IdKey" AS "IdKey",
        c."Usuario" AS "Usuario", c."IdContacto" AS "IdContacto"))
$$;

-- PRS_GetPContactoByTipo (caller: getPContactoByTipo): the person's contacts of a type (all with
-- an empty type).
CREATE OR REPLACE FUNCTION "PRS_GetPContactoByTipo"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPO" varchar DEFAULT '')
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg("PER_PContactoXml"(c) ORDER BY c."IdContacto") FROM "PContacto" c
    WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC" AND (coalesce("TIPO", '') = '' OR c."Tipo" = "TIPO")
$$;

-- PRS_addPDirecciones / PRS_getPDirecciones / TF_delPDireccion (callers: addPDirecciones,
-- getPDirecciones, delPDireccion): the person's addresses, numbered by PCNoContrato (0 takes the
-- next number).
CREATE OR REPLACE PROCEDURE "PRS_addPDirecciones"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TDIRECCION" varchar,
    "LINEA1" varchar, "LINEA2" varchar DEFAULT NULL, "CODPAIS" varchar DEFAULT NULL, "CODDANE" varchar DEFAULT NULL,
    "TELEFONO" varchar DEFAULT NULL, "CODESTADO" varchar DEFAULT NULL, "CODCIUDAD" varchar DEFAULT NULL,
    "PCNOCONTRATO" integer DEFAULT 0, "BARRIO" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE iNo integer := coalesce("PCNOCONTRATO", 0);
BEGIN
    IF coalesce(trim("LINEA1"), '') = '' THEN RAISE EXCEPTION 'La direccion es obligatoria'; END IF;
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    IF iNo = 0 THEN
        SELECT coalesce(max(d."PCNoContrato"), 0) + 1 INTO iNo FROM "PDirecciones" d
        WHERE d."IdKatios" = "IDKATIOS" AND d."TDoc" = "TDOC" AND d."NDoc" = "NDOC";
    END IF;
    INSERT INTO "PDirecciones" ("IdKatios", "TDoc", "NDoc", "PCNoContrato", "TDireccion", "Linea1", "Linea2", "CodPais",
        "CodDane", "Telefono", "CodEstado", "CodCiudad", "Barrio")
    VALUES ("IDKATIOS", "TDOC", "NDOC", iNo, "TDIRECCION", "LINEA1", "LINEA2", "CODPAIS", "CODDANE", "TELEFONO",
        "CODESTADO", "CODCIUDAD", "BARRIO")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "PCNoContrato") DO UPDATE SET "TDireccion" = EXCLUDED."TDireccion",
        "Linea1" = EXCLUDED."Linea1", "Linea2" = EXCLUDED."Linea2", "CodPais" = EXCLUDED."CodPais",
        "CodDane" = EXCLUDED."CodDane", "Telefono" = EXCLUDED."Telefono", "CodEstado" = EXCLUDED."CodEstado",
        "CodCiudad" = EXCLUDED."CodCiudad", "Barrio" = EXCLUDED."Barrio";
END $$;

CREATE OR REPLACE FUNCTION "PRS_getPDirecciones"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(xmlelement(name "PDirecciones", xmlattributes(d."TDoc" AS "TDoc", d."NDoc" AS "NDoc",
        d."TDireccion" AS "TDireccion", d."Linea1" AS "Linea1", d."Linea2" AS "Linea2", d."CodPais" AS "CodPais",
        d."CodDane" AS "CodDane", d."Telefono" AS "Telefono", d."CodEstado" AS "CodEstado", d."CodCiudad" AS "CodCiudad",
        d."PCNoContrato" AS "PCNoContrato", d."Barrio" AS "Barrio")) ORDER BY d."PCNoContrato")
    FROM "PDirecciones" d WHERE d."IdKatios" = "IDKATIOS" AND d."TDoc" = "TDOC" AND d."NDoc" = "NDOC"
$$;

CREATE OR REPLACE PROCEDURE "TF_delPDireccion"("ID_LORRINIX" varchar, "TDOC" varchar, "NDOC" varchar, "PCNoContrato" varchar)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    DELETE FROM "PDirecciones" d WHERE d."IdKatios" = "ID_LORRINIX" AND d."TDoc" = "TDOC" AND d."NDoc" = "NDOC"
        AND d."PCNoContrato"::text = "PCNoContrato";
    IF NOT FOUND THEN RAISE EXCEPTION 'La direccion % no existe', "PCNoContrato"; END IF;
END $$;

-- SP_getPersonaExist (caller: getPersonaExist): the person as a Per element with its names, birth
-- date, mobile, e-mail and whether they are verified; NULL when none.
CREATE OR REPLACE FUNCTION "SP_getPersonaExist"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Per", xmlattributes(p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
        coalesce(g."PERNombre1", p."Nombres", '') AS "Nombre1", coalesce(g."PERNombre2", '') AS "Nombre2",
        coalesce(g."PERApellido1", p."Apellidos", '') AS "Apellido1", coalesce(g."PERApellido2", '') AS "Apellido2",
        coalesce(to_char(g."PERFechaNacimiento", 'YYYY-MM-DD'), '') AS "FechaNac", coalesce(p."Celular", '') AS "Celular",
        coalesce(p."Email", '') AS "Email", coalesce(p."Nombres", '') AS "RazonSocial", p."NOMBRECORTO" AS "NOMBRECORTO",
        g."PERSexo" AS "Sexo",
        coalesce((SELECT max(c."Verificacion") FROM "PContacto" c WHERE c."IdKatios" = p."IdKatios" AND c."TDoc" = p."TDoc"
            AND c."NDoc" = p."NDoc" AND c."Tipo" = 'CORREO' AND c."Valor" = p."Email"), '0') AS "VerifEmail",
        coalesce((SELECT max(c."Verificacion") FROM "PContacto" c WHERE c."IdKatios" = p."IdKatios" AND c."TDoc" = p."TDoc"
            AND c."NDoc" = p."NDoc" AND c."Tipo" = 'MOVIL' AND c."Valor" = p."Celular"), '0') AS "VerifCel"))
    FROM "Personas" p
    LEFT JOIN "PNGeneral" g ON g."IdKatios" = p."IdKatios" AND g."TDoc" = p."TDoc" AND g."NDoc" = p."NDoc"
    WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC"
$$;

-- GET_PGENERALSIMPLE (caller: GetPNGeneralSimple): the natural person as SP_GETPersona gives it.
CREATE OR REPLACE FUNCTION "GET_PGENERALSIMPLE"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$ SELECT "SP_GETPersona"("TDOC", "NDOC", "IDKATIOS", 'NATURAL', false) $$;

-- GET_PersonaByEmail (caller: RNPersona.GET_PersonaByEmail): the persons with that e-mail.
CREATE OR REPLACE FUNCTION "GET_PersonaByEmail"("IDKATIOS" varchar, "EMAIL" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(xmlelement(name "Personas", xmlattributes(p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
        p."Nombres" AS "Nombres", p."Email" AS "Email", p."Celular" AS "Celular")))
    FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND lower(p."Email") = lower("EMAIL")
$$;

-- UPD_CodigoRecuperacion (caller: actualizarCodigoRecuperacion, personas_RecuperarContrasenaGeneracion):
-- keeps the encrypted recovery code on the persons of that e-mail, where personas_RecuperarContrasenaValidacion
-- and personas_RCCambiarContraseña check it; answers how many took it, and an e-mail of no person is an error.
CREATE OR REPLACE FUNCTION "UPD_CodigoRecuperacion"("IDKATIOS" varchar, "EMAIL" varchar, "CODIGOENC" varchar)
RETURNS xml LANGUAGE plpgsql AS $$
DECLARE iPersonas integer;
BEGIN
    UPDATE "Personas" p SET "CodigoRecuperacion" = "CODIGOENC" WHERE p."IdKatios" = "IDKATIOS" AND p."Email" = "EMAIL";
    GET DIAGNOSTICS iPersonas = ROW_COUNT;
    IF iPersonas = 0 THEN RAISE EXCEPTION 'El correo % no es de ninguna persona', "EMAIL"; END IF;
    RETURN xmlelement(name "CODIGO", xmlattributes("EMAIL" AS "Email", iPersonas AS "Personas"));
END $$;

-- SP_GETCUENTASPERSONA / SP_DELCuentas (callers: getCuentasxTNDoc, delPCuenta): the person's bank
-- accounts (of one account type, or all with an empty, 0 or T type), and one deleted.
CREATE OR REPLACE FUNCTION "SP_GETCUENTASPERSONA"("IDKATIOS" varchar, "TIPO" varchar, "NDOC" varchar, "TDOC" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlagg(xmlelement(name "PCUENTA", xmlattributes(c."PCIdCuenta" AS "PCIdCuenta",
        CASE WHEN c."PRINCIPAL" THEN 1 ELSE 0 END AS "Principal", c."TDoc" AS "tDocumento", c."NDoc" AS "nDococumento",
        c."TDocC" AS "tDocumentoTercero", c."NDocC" AS "nDococumentoTercero", c."Referencia" AS "Referencia",
        c."PCTipoCuenta" AS "PCTipoCuenta", c."PCNombreBanco" AS "PCNombreBanco", c."PCNoCuenta" AS "PCNoCuenta",
        c."PCIdBanco" AS "PCIdBanco", c."PCDescTipoCuenta" AS "PCDescTipoCuenta", t."Nombres" AS "NombreTercero",
        c."Alias" AS "AliasC")) ORDER BY c."PCIdCuenta")
    FROM "PCuentas" c
    LEFT JOIN "Personas" t ON t."IdKatios" = c."IdKatios" AND t."TDoc" = c."TDocC" AND t."NDoc" = c."NDocC"
    WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC"
      AND (coalesce("TIPO", '') IN ('', '0', 'T') OR c."PCTipoCuenta"::text = "TIPO")
$$;

CREATE OR REPLACE PROCEDURE "SP_DELCuentas"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "PCIdCuenta" varchar)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    DELETE FROM "PCuentas" c WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC" AND c."PCIdCuenta" = "PCIdCuenta";
    IF NOT FOUND THEN RAISE EXCEPTION 'La cuenta % no existe', "PCIdCuenta"; END IF;
END $$;

-- Person types (PerXTiposController, RNPerxTipo). Each answer is one document (ExecuteXmlReader):
-- RESPUESTA holding a PERXTIPO per type held, with its ADICIONALES values, or the PERTIPODEF
-- definitions with their extra fields.
CREATE OR REPLACE FUNCTION "PER_PerXTipoXml"(t "PerXTipo") RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "PERXTIPO", xmlattributes(t."TDoc" AS "TDoc", t."NDoc" AS "NDoc", t."Id" AS "Id",
        d."Descripcion" AS "Descripcion", t."TdocOwner" AS "tdocOwner", t."NdocOwner" AS "ndocOwner",
        t."IDUbicacionOwner" AS "IDUbicacionOwner", p."Nombres" AS "Nombres"),
        (SELECT xmlagg(xmlelement(name "ADICIONALES", xmlattributes(a."IdDetalle" AS "IdDetalle", a."Valor" AS "Valor")) ORDER BY a."IdDetalle")
         FROM "PerXTipoAdicionales" a WHERE a."IdKatios" = t."IdKatios" AND a."TDoc" = t."TDoc" AND a."NDoc" = t."NDoc" AND a."Id" = t."Id"))
    FROM (SELECT 1) x
    LEFT JOIN "PerTipoDef" d ON d."IdKatios" = t."IdKatios" AND d."Id" = t."Id"
    LEFT JOIN "Personas" p ON p."IdKatios" = t."IdKatios" AND p."TDoc" = t."TDoc" AND p."NDoc" = t."NDoc"
$$;

-- PER_GETPERSONASXTIPO (caller: GetPersonasXTipo): the person's type, read as one PerXTipo.
CREATE OR REPLACE FUNCTION "PER_GETPERSONASXTIPO"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPO" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT coalesce((SELECT "PER_PerXTipoXml"(t) FROM "PerXTipo" t WHERE t."IdKatios" = "IDKATIOS" AND t."TDoc" = "TDOC"
        AND t."NDoc" = "NDOC" AND t."Id" = "TIPO"),
        xmlelement(name "RESPUESTA", xmlelement(name "ERROR", 1), xmlelement(name "DESCRIPCION",
            'La persona ' || "TDOC" || '-' || "NDOC" || ' no tiene el tipo ' || "TIPO")))
$$;

-- PER_GETPERSONASXTIPOBYNOMBRE (caller: GetPersonasXTipoBYNombre): the persons of a type whose name
-- holds NOMBRES.
CREATE OR REPLACE FUNCTION "PER_GETPERSONASXTIPOBYNOMBRE"("IDKATIOS" varchar, "NOMBRES" varchar, "TIPO" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg("PER_PerXTipoXml"(t) ORDER BY p."Nombres"))
    FROM "PerXTipo" t JOIN "Personas" p ON p."IdKatios" = t."IdKatios" AND p."TDoc" = t."TDoc" AND p."NDoc" = t."NDoc"
    WHERE t."IdKatios" = "IDKATIOS" AND t."Id" = "TIPO"
      AND (p."Nombres" || ' ' || coalesce(p."Apellidos", '')) ILIKE '%' || coalesce("NOMBRES", '') || '%'
$$;

-- PER_getPerTipoDef / PER_GetTiposPersonasById: the type definitions (one, or all with an empty
-- type) with the extra fields each allows.
CREATE OR REPLACE FUNCTION "PER_getPerTipoDef"("IDKATIOS" varchar, "TIPO" varchar DEFAULT '')
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg(xmlelement(name "PERTIPODEF", xmlattributes(d."Id" AS "Id", d."Descripcion" AS "Descripcion"),
        (SELECT xmlagg(xmlelement(name "ADICIONALES", xmlattributes(a."IdDetalle" AS "IdDetalle", a."Descripcion" AS "Descripcion")) ORDER BY a."IdDetalle")
         FROM "PerTipoDefAdicional" a WHERE a."IdKatios" = d."IdKatios" AND a."Id" = d."Id")) ORDER BY d."Id"))
    FROM "PerTipoDef" d WHERE d."IdKatios" = "IDKATIOS" AND (coalesce("TIPO", '') = '' OR d."Id" = "TIPO")
$$;

CREATE OR REPLACE FUNCTION "PER_GetTiposPersonasById"("IDKATIOS" varchar, "ID" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$ SELECT "PER_getPerTipoDef"("IDKATIOS", "ID") $$;

-- PER_getPerXTipo / PER_getPerTipoDefByNdoc: the types held by a person (all with an empty type),
-- or by whoever has that document number.
CREATE OR REPLACE FUNCTION "PER_getPerXTipo"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPO" varchar DEFAULT '')
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg("PER_PerXTipoXml"(t) ORDER BY t."Id")) FROM "PerXTipo" t
    WHERE t."IdKatios" = "IDKATIOS" AND t."TDoc" = "TDOC" AND t."NDoc" = "NDOC" AND (coalesce("TIPO", '') = '' OR t."Id" = "TIPO")
$$;

CREATE OR REPLACE FUNCTION "PER_getPerTipoDefByNdoc"("IDKATIOS" varchar, "NDOC" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "RESPUESTA", xmlagg("PER_PerXTipoXml"(t) ORDER BY t."Id")) FROM "PerXTipo" t
    WHERE t."IdKatios" = "IDKATIOS" AND t."NDoc" = "NDOC"
$$;

-- PER_auPerXTipo / PER_auPerXTipoAdicional (caller: auPerXTipo): gives the person a type defined for
-- the company, and one value of the type's extra fields.
CREATE OR REPLACE PROCEDURE "PER_auPerXTipo"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPO" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "PerTipoDef" d WHERE d."IdKatios" = "IDKATIOS" AND d."Id" = "TIPO") THEN
        RAISE EXCEPTION 'El tipo de persona % no existe', "TIPO";
    END IF;
    INSERT INTO "PerXTipo" ("IdKatios", "TDoc", "NDoc", "Id") VALUES ("IDKATIOS", "TDOC", "NDOC", "TIPO") ON CONFLICT DO NOTHING;
END $$;

CREATE OR REPLACE PROCEDURE "PER_auPerXTipoAdicional"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "TIPO" varchar,
    "ATRIBUTO" varchar, "VALOR" varchar)
LANGUAGE sql AS $$ CALL "au_perXTipoAdicional"("IDKATIOS", "TDOC", "NDOC", "TIPO", "ATRIBUTO", "VALOR") $$;

-- PER_delPerXTipo / PER_delPerXTipoAdicional (caller: delPerXTipo): takes the type from the person,
-- after its extra values (IDDETALLE '*' is all of them).
CREATE OR REPLACE PROCEDURE "PER_delPerXTipoAdicional"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "ID" varchar, "IDDETALLE" varchar)
LANGUAGE sql AS $$
    DELETE FROM "PerXTipoAdicionales" a WHERE a."IdKatios" = "IDKATIOS" AND a."TDoc" = "TDOC" AND a."NDoc" = "NDOC"
        AND a."Id" = "ID" AND ("IDDETALLE" = '*' OR a."IdDetalle" = "IDDETALLE");
$$;

CREATE OR REPLACE PROCEDURE "PER_delPerXTipo"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "ID" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM "PerXTipo" t WHERE t."IdKatios" = "IDKATIOS" AND t."TDoc" = "TDOC" AND t."NDoc" = "NDOC" AND t."Id" = "ID";
    IF NOT FOUND THEN RAISE EXCEPTION 'La persona %-% no tiene el tipo %', "TDOC", "NDOC", "ID"; END IF;
END $$;

-- Sales agents (comerciales) and their offices (callers: addComercial and registrarPersonaTCI):
-- the agent, registered (or updated) at an office of the company, and the offices the agent and the
-- agent's user work at.
CREATE OR REPLACE PROCEDURE "SP_AddComerciales"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "CODOFICINA" integer,
    "ESTADO" boolean DEFAULT true, "CARGO" integer DEFAULT NULL, "PCOMISION" numeric DEFAULT 0)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    -- Office 0 is none: the catalogue portal's agents (registrarPersonaTCI) are registered so.
    IF coalesce("CODOFICINA", 0) <> 0 AND NOT EXISTS (SELECT 1 FROM "Oficinas" o WHERE o."IdKatios" = "IDKATIOS" AND o."OFCodigo" = "CODOFICINA") THEN
        RAISE EXCEPTION 'La oficina % no existe', "CODOFICINA";
    END IF;
    INSERT INTO "Comerciales" ("IdKatios", "TDoc", "NDoc", "codOficina", "Estado", "Cargo", "PComision")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "CODOFICINA", coalesce("ESTADO", true), "CARGO", coalesce("PCOMISION", 0))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET "codOficina" = EXCLUDED."codOficina",
        "Estado" = EXCLUDED."Estado", "Cargo" = EXCLUDED."Cargo", "PComision" = EXCLUDED."PComision";
    INSERT INTO "PerXTipo" ("IdKatios", "TDoc", "NDoc", "Id") VALUES ("IDKATIOS", "TDOC", "NDOC", 'COMERCIAL') ON CONFLICT DO NOTHING;
END $$;

CREATE OR REPLACE PROCEDURE "SP_AUComercial"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "CODOFICINA" integer,
    "ESTADO" boolean DEFAULT true, "CARGO" integer DEFAULT NULL, "PCOMISION" numeric DEFAULT 0)
LANGUAGE sql AS $$ CALL "SP_AddComerciales"("IDKATIOS", "TDOC", "NDOC", "CODOFICINA", "ESTADO", "CARGO", "PCOMISION") $$;

CREATE OR REPLACE PROCEDURE "SP_AddOficinaXComercial"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "OFCOGIDO" integer,
    "PRINCIPAL" boolean DEFAULT false)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Comerciales" c WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'El comercial %-% no existe', "TDOC", "NDOC";
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "Oficinas" o WHERE o."IdKatios" = "IDKATIOS" AND o."OFCodigo" = "OFCOGIDO") THEN
        RAISE EXCEPTION 'La oficina % no existe', "OFCOGIDO";
    END IF;
    INSERT INTO "OficinasXComercial" ("IdKatios", "TDoc", "NDoc", "OFCodigo", "Principal")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "OFCOGIDO", coalesce("PRINCIPAL", false))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "OFCodigo") DO UPDATE SET "Principal" = EXCLUDED."Principal";
END $$;

CREATE OR REPLACE PROCEDURE "SP_AddOficinaXUsuario"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "OFCOGIDO" integer,
    "PRINCIPAL" boolean DEFAULT false)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Oficinas" o WHERE o."IdKatios" = "IDKATIOS" AND o."OFCodigo" = "OFCOGIDO") THEN
        RAISE EXCEPTION 'La oficina % no existe', "OFCOGIDO";
    END IF;
    INSERT INTO "OficinasXUsuario" ("IdKatios", "TDoc", "NDoc", "OFCodigo", "Principal")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "OFCOGIDO", coalesce("PRINCIPAL", false))
    ON CONFLICT ("IdKatios", "TDoc", "NDoc", "OFCodigo") DO UPDATE SET "Principal" = EXCLUDED."Principal";
END $$;

-- Personal references (callers: RNPersona.auReferenciaTrx and auReferenciaDesdeContactos,
-- RNReferencias.auReferencia and deleteReferencias). A reference without an id takes the person's
-- next number; SP_AUReferenciaV2 answers the id it saved (or deleted with @DELETE).
CREATE OR REPLACE FUNCTION "SP_AUReferenciaV2"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "IdReferencia" varchar,
    "CelularReferencia" varchar, "IdRefValidado" varchar, "IdKey" varchar, "FechaSolicitud" varchar, "Nombre" varchar,
    "Obsv1" varchar, "Obsv2" varchar, "Telefono" varchar, "Direccion" varchar, "Parentezco" integer, "TiempoConocer" integer,
    "Actividad" integer, "Email" varchar, "TipoReferencia" integer, "Ciudad" varchar, "HorarioReferenciacion" varchar,
    "DELETE" boolean DEFAULT false) RETURNS text
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE sId varchar := nullif(trim(coalesce("IdReferencia", '')), '');
BEGIN
    IF coalesce("DELETE", false) THEN
        DELETE FROM "Referencias" r WHERE r."IdKatios" = "IDKATIOS" AND r."TDoc" = "TDOC" AND r."NDoc" = "NDOC" AND r."IdReferencia" = sId;
        IF NOT FOUND THEN RAISE EXCEPTION 'La referencia % no existe', sId; END IF;
        RETURN sId;
    END IF;
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    IF coalesce(trim("Nombre"), '') = '' THEN RAISE EXCEPTION 'El nombre de la referencia es obligatorio'; END IF;
    IF sId IS NULL THEN
        SELECT (coalesce(max(CASE WHEN r."IdReferencia" ~ '^\d+$' THEN r."IdReferencia"::bigint END), 0) + 1)::varchar INTO sId
        FROM "Referencias" r WHERE r."IdKatios" = "IDKATIOS" AND r."TDoc" = "TDOC" AND r."NDoc" = "NDOC";
    END IF;
    INSERT INTO "Referencias" AS r ("IdKatios", "TDoc", "NDoc", "IdReferencia", "CelularReferencia", "IdRefValidado", "IdKey",
        "FechaSolicitud", "Nombre", "Obsv1", "Obsv2", "Telefono", "Direccion", "Parentezco", "TiempoConocer", "Actividad",
        "Email", "TipoReferencia", "Ciudad", "HorarioReferenciacion")
    VALUES ("IDKATIOS", "TDOC", "NDOC", sId, "CelularReferencia", "IdRefValidado", "IdKey",
        coalesce(nullif("FechaSolicitud", ''), to_char(now(), 'YYYY-MM-DD')), "Nombre", "Obsv1", "Obsv2", "Telefono",
        "Direccion", "Parentezco", "TiempoConocer", "Actividad", "Email", "TipoReferencia", "Ciudad", "HorarioReferenciacion")
    ON CONFLICT ON CONSTRAINT "Referencias_pkey" DO UPDATE SET "CelularReferencia" = EXCLUDED."CelularReferencia",
        "IdRefValidado" = EXCLUDED."IdRefValidado", "IdKey" = EXCLUDED."IdKey", "Nombre" = EXCLUDED."Nombre",
        "Obsv1" = EXCLUDED."Obsv1", "Obsv2" = EXCLUDED."Obsv2", "Telefono" = EXCLUDED."Telefono",
        "Direccion" = EXCLUDED."Direccion", "Parentezco" = EXCLUDED."Parentezco", "TiempoConocer" = EXCLUDED."TiempoConocer",
        "Actividad" = EXCLUDED."Actividad", "Email" = EXCLUDED."Email", "TipoReferencia" = EXCLUDED."TipoReferencia",
        "Ciudad" = EXCLUDED."Ciudad", "HorarioReferenciacion" = EXCLUDED."HorarioReferenciacion";
    RETURN sId;
END $$;

CREATE OR REPLACE PROCEDURE "SF_AUREFERENCIA"("idLorrinix" varchar, "tdoc" varchar, "ndoc" varchar, "idreferencia" varchar,
    "celular" varchar, "nombre" varchar, "obs1" varchar, "obs2" varchar, "tiporef" integer, "tiempoconocer" integer,
    "email" varchar, "ciudad" varchar, "horarioref" varchar, "telefono" varchar, "direccion" varchar,
    "parentezco" varchar, "actividad" varchar, "idkey" varchar)
LANGUAGE plpgsql AS $$
BEGIN
    PERFORM "SP_AUReferenciaV2"("idLorrinix", "tdoc", "ndoc", "idreferencia", "celular", '0', "idkey", '', "nombre", "obs1",
        "obs2", "telefono", "direccion", nullif("parentezco", '')::integer, "tiempoconocer", nullif("actividad", '')::integer,
        "email", "tiporef", "ciudad", "horarioref", false);
END $$;

CREATE OR REPLACE PROCEDURE "SF_DELETEREFERENCIAS"("idLorrinix" varchar, "tdoc" varchar, "ndoc" varchar)
LANGUAGE sql AS $$
    DELETE FROM "Referencias" r WHERE r."IdKatios" = "idLorrinix" AND r."TDoc" = "tdoc" AND r."NDoc" = "ndoc";
$$;

CREATE OR REPLACE FUNCTION "AUReferenciaDesdeContactos"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "Nombre" varchar,
    "Telefono" varchar, "Email" varchar) RETURNS text
LANGUAGE sql AS $$
    SELECT "SP_AUReferenciaV2"("IDKATIOS", "TDOC", "NDOC", '', "Telefono", '0', '', '', "Nombre", '', '', "Telefono", '',
        0, 0, 0, "Email", 2, '', '', false)
$$;

-- Work shifts (JornadasController): DEL_jornadas clears a shift before udpjornadas writes it again;
-- get_jornadas answers in @result the shifts (one by id, else those starting between FECHAINI and
-- FECHAFIN) as JSON in the shape postJornadas takes, each worker with the hour classes computed;
-- get_lastidjornada the highest shift number.
CREATE OR REPLACE PROCEDURE "DEL_jornadas"("IDKATIOS" varchar, "IDJORNADA" varchar)
LANGUAGE sql AS $$
    DELETE FROM "jornadaperdet" d WHERE d."idkatios" = "IDKATIOS" AND d."idjornada" = "IDJORNADA";
    DELETE FROM "jornadaper" p WHERE p."idkatios" = "IDKATIOS" AND p."idjornada" = "IDJORNADA";
    DELETE FROM "jornadaenc" e WHERE e."idkatios" = "IDKATIOS" AND e."idjornada" = "IDJORNADA";
$$;

CREATE OR REPLACE PROCEDURE "get_jornadas"("IDKATIOS" varchar, "IDJORNADA" varchar, "FECHAINI" varchar, "FECHAFIN" varchar,
    INOUT "result" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT json_build_object('Jornadas', coalesce(json_agg(json_build_object('idjornada', e."idjornada",
        'fhinicio', e."fhinicio", 'fhfin', e."fhfin", 'rol', e."rol",
        'detalle', (SELECT coalesce(json_agg(json_build_object('tdoc', p."tdoc", 'ndoc', p."ndoc", 'nombres', per."Nombres",
                'HL', p."HL", 'HED', p."HED", 'HEN', p."HEN", 'RN', p."RN", 'FHL', p."FHL", 'FHED', p."FHED", 'FHEN', p."FHEN", 'FRN', p."FRN",
                'detallehoras', (SELECT coalesce(json_agg(json_build_object('fhentrada', d."fhentrada", 'fhsalida', d."fhsalida",
                        'difhoras', d."tiempo", 'observacion', d."observaciones") ORDER BY d."fhentrada"), '[]')
                    FROM "jornadaperdet" d WHERE d."idkatios" = p."idkatios" AND d."idjornada" = p."idjornada"
                      AND d."tdoc" = p."tdoc" AND d."ndoc" = p."ndoc")) ORDER BY p."ndoc"), '[]')
            FROM "jornadaper" p
            LEFT JOIN "Personas" per ON per."IdKatios" = p."idkatios" AND per."TDoc" = p."tdoc" AND per."NDoc" = p."ndoc"
            WHERE p."idkatios" = e."idkatios" AND p."idjornada" = e."idjornada")) ORDER BY e."fhinicio"), '[]'))::text
    INTO "result"
    FROM "jornadaenc" e
    WHERE e."idkatios" = "IDKATIOS" AND CASE WHEN coalesce("IDJORNADA", '') <> '' THEN e."idjornada" = "IDJORNADA"
        ELSE e."fhinicio" >= "FECHAINI"::date AND e."fhinicio" < "FECHAFIN"::date + 1 END;
END $$;

CREATE OR REPLACE FUNCTION "get_lastidjornada"("IDKATIOS" varchar) RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "JORNADA", xmlattributes(max(e."idjornada"::bigint) AS "idjornada"))
    FROM "jornadaenc" e WHERE e."idkatios" = "IDKATIOS" AND e."idjornada" ~ '^\d+$'
    HAVING count(*) > 0
$$;

-- Upd_ValIdentidad (caller: RNIdentidad.EvidenteStep2): keeps the identity check's answer (the
-- gateway's evaluation with the document and date) on the person, where GetStatusIdentidad reads it.
CREATE OR REPLACE PROCEDURE "Upd_ValIdentidad"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "RESPUESTA" text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "Personas" p SET "Identidad" = "RESPUESTA" WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC";
    IF NOT FOUND THEN RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC"; END IF;
END $$;

-- Verifying a contact (callers: verificarPContacto, verificarCorreo, verificaCelularUsuariosSistema):
-- the key sent to the contact (its IdKey) marks it verified. VerificarPContacto answers 1, or I for
-- a key no contact of the person has; SP_VerificaCelularUsuariosSistema 1 for the mobile's key, else
-- A; SP_VerificarCorreo verifies the e-mail whose key it is and answers the person's mobile (PCCel)
-- to verify next.
CREATE OR REPLACE FUNCTION "VerificarPContacto"("IDKATIOS" varchar, "IDKEY" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS varchar LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "PContacto" c SET "Verificacion" = '1', "FechaAct" = current_date
    WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC" AND c."IdKey" = "IDKEY" AND coalesce("IDKEY", '') <> '';
    IF NOT FOUND THEN RETURN 'I'; END IF;
    UPDATE "Personas" p SET "PERIdUsuarioValidado" = 'V' WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC";
    RETURN '1';
END $$;

CREATE OR REPLACE FUNCTION "SP_VerificaCelularUsuariosSistema"("IDKATIOS" varchar, "IDKEY" varchar, "TDOC" varchar, "NDOC" varchar)
RETURNS varchar LANGUAGE plpgsql AS $$
BEGIN
    UPDATE "PContacto" c SET "Verificacion" = '1', "FechaAct" = current_date
    WHERE c."IdKatios" = "IDKATIOS" AND c."TDoc" = "TDOC" AND c."NDoc" = "NDOC" AND c."Tipo" = 'MOVIL'
      AND c."IdKey" = "IDKEY" AND coalesce("IDKEY", '') <> '';
    RETURN CASE WHEN FOUND THEN '1' ELSE 'A' END;
END $$;

CREATE OR REPLACE FUNCTION "SP_VerificarCorreo"("IDKATIOS" varchar, "IDKEY" varchar) RETURNS xml
LANGUAGE sql AS $$
    WITH u AS (UPDATE "PContacto" x SET "Verificacion" = '1', "FechaAct" = current_date
        WHERE x."IdKatios" = "IDKATIOS" AND x."Tipo" = 'CORREO' AND x."IdKey" = "IDKEY" AND coalesce("IDKEY", '') <> ''
        RETURNING x."IdKatios", x."TDoc", x."NDoc")
    SELECT xmlelement(name "PCCel", xmlattributes(m."TDoc" AS "TDoc", m."NDoc" AS "NDoc", m."Verificacion" AS "Verificacion",
        m."IdKey" AS "IdKey", m."Valor" AS "Celular", m."IdContacto" AS "IdContacto"))
    FROM u JOIN "PContacto" m ON m."IdKatios" = u."IdKatios" AND m."TDoc" = u."TDoc" AND m."NDoc" = u."NDoc" AND m."Tipo" = 'MOVIL'
    ORDER BY m."Principal" DESC, m."IdContacto" LIMIT 1
$$;

-- SP_AUUsuarioSistema (caller: RNPersona.addUsuarioSistema, when a person is registered or invited
-- with a profile): the person's system user, with its profile, processes profile, office and post.
CREATE OR REPLACE PROCEDURE "SP_AUUsuarioSistema"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "ESTADO" integer DEFAULT 1,
    "NOMPERFIL" varchar DEFAULT NULL, "PERMENU" varchar DEFAULT NULL, "PERPROCESOS" varchar DEFAULT NULL,
    "PERDOCUMENTOS" varchar DEFAULT NULL, "PEREXPORTAR" varchar DEFAULT NULL, "PERCAPTURAS" varchar DEFAULT NULL,
    "PERACTIVIDADES" varchar DEFAULT NULL, "EMPRESAA" varchar DEFAULT NULL, "NIVEL1" varchar DEFAULT NULL,
    "OFICINA" integer DEFAULT 0, "Cargo" varchar DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    IF NOT EXISTS (SELECT 1 FROM "Personas" p WHERE p."IdKatios" = "IDKATIOS" AND p."TDoc" = "TDOC" AND p."NDoc" = "NDOC") THEN
        RAISE EXCEPTION 'La persona %-% no existe', "TDOC", "NDOC";
    END IF;
    IF coalesce(trim("NOMPERFIL"), '') = '' THEN RAISE EXCEPTION 'El perfil del usuario es obligatorio'; END IF;
    INSERT INTO "UsuariosSistema" AS u ("IdKatios", "TDoc", "NDoc", "NomPerfil", "PerfilProcesos", "Oficina", "Cargo", "Estado")
    VALUES ("IDKATIOS", "TDOC", "NDOC", "NOMPERFIL", coalesce("PERPROCESOS", "NOMPERFIL"), coalesce("OFICINA", 0), "Cargo", coalesce("ESTADO", 1))
    ON CONFLICT ON CONSTRAINT "UsuariosSistema_pkey" DO UPDATE SET "NomPerfil" = EXCLUDED."NomPerfil",
        "PerfilProcesos" = EXCLUDED."PerfilProcesos", "Oficina" = EXCLUDED."Oficina", "Cargo" = EXCLUDED."Cargo",
        "Estado" = EXCLUDED."Estado";
END $$;

-- USU_VERIFICARUSUARIOPORDATOSCONTACTO (caller: verificarUsuarioByDatosContacto, invitarPersona):
-- the person whose mobile or e-mail contact is given, and whether it has a system user already
-- (UsuarioSistema 1) or not (0); NULL when no person has those contacts.
CREATE OR REPLACE FUNCTION "USU_VERIFICARUSUARIOPORDATOSCONTACTO"("IDKATIOS" varchar, "EMAIL" varchar, "CELULAR" varchar)
RETURNS xml LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "UsuariosSistema", xmlattributes(c."TDoc" AS "TDoc", c."NDoc" AS "NDoc",
        CASE WHEN EXISTS (SELECT 1 FROM "UsuariosSistema" u WHERE u."IdKatios" = c."IdKatios" AND u."TDoc" = c."TDoc" AND u."NDoc" = c."NDoc")
             THEN 1 ELSE 0 END AS "UsuarioSistema"))
    FROM "PContacto" c
    WHERE c."IdKatios" = "IDKATIOS" AND ((c."Tipo" = 'CORREO' AND c."Valor" = nullif("EMAIL", ''))
       OR (c."Tipo" = 'MOVIL' AND c."Valor" = nullif("CELULAR", '')))
    ORDER BY c."TDoc", c."NDoc" LIMIT 1
$$;

-- SP_AUPFacturaE / GET_NombrePersonaRFC (callers: RNPersona.au_PFacturaE, get_nombre_persona_RFC):
-- the person's e-invoice data saved, and the name of the person with an RFC.
CREATE OR REPLACE PROCEDURE "SP_AUPFacturaE"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "RFC" varchar,
    "USOCFDI" varchar DEFAULT '', "EMAIL" varchar DEFAULT '') LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(trim("RFC"), '') = '' THEN RAISE EXCEPTION 'El RFC es obligatorio'; END IF;
    INSERT INTO "PFacturaE" AS f ("IdKatios", "TDoc", "NDoc", "RFC", "UsoCFDI", "Email") VALUES ("IDKATIOS", "TDOC", "NDOC", upper(trim("RFC")), "USOCFDI", "EMAIL")
    ON CONFLICT ("IdKatios", "TDoc", "NDoc") DO UPDATE SET "RFC" = EXCLUDED."RFC", "UsoCFDI" = EXCLUDED."UsoCFDI", "Email" = EXCLUDED."Email", "Fecha" = now();
END $$;
CREATE OR REPLACE FUNCTION "GET_NombrePersonaRFC"("IDKATIOS" varchar, "RFC" varchar) RETURNS xml LANGUAGE sql STABLE AS $$
SELECT xmlelement(name "PERSONA", xmlattributes(p."TDoc" AS "TDoc", p."NDoc" AS "NDoc", p."Nombres" AS "Nombres"))
FROM "PFacturaE" f JOIN "Personas" p ON p."IdKatios" = f."IdKatios" AND p."TDoc" = f."TDoc" AND p."NDoc" = f."NDoc"
WHERE f."IdKatios" = $1 AND f."RFC" = upper(trim($2)) ORDER BY f."Fecha" DESC LIMIT 1 $$;

-- SP_AUCATALOGOS / SP_AUCATALOGOSADICIONALES / DELCATALOGOS (callers: addCatalogoXComercial and
-- delCatalogoXComercial, for registrarPersonaTCI and upd_MiPerfil): the catalogues a sales agent
-- sells (CatalogosXComercial, which ServGenerales' GET_CATALOGOSXCOMERCIAL reads): one saved, answering
-- its id (a new one, 0, takes the agent's catalogue of that name or the next number), its extra
-- values, and all of them deleted.
CREATE OR REPLACE FUNCTION "SP_AUCATALOGOS"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "IDCATALOGO" integer, "NOMBRE" varchar)
RETURNS varchar LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE sId varchar := nullif(coalesce("IDCATALOGO", 0), 0)::varchar;
BEGIN
    IF sId IS NULL THEN
        SELECT c."IdCatalogo" INTO sId FROM "CatalogosXComercial" c
        WHERE c."IdLorrinix" = "IDKATIOS" AND c."Tdoc" = "TDOC" AND c."Ndoc" = "NDOC" AND c."Nombre" = "NOMBRE";
        sId := coalesce(sId, (SELECT (coalesce(max(c."IdCatalogo"::integer), 0) + 1)::varchar FROM "CatalogosXComercial" c
            WHERE c."IdLorrinix" = "IDKATIOS" AND c."Tdoc" = "TDOC" AND c."Ndoc" = "NDOC" AND c."IdCatalogo" ~ '^[0-9]+$'));
    END IF;
    INSERT INTO "CatalogosXComercial" AS c ("IdLorrinix", "Tdoc", "Ndoc", "IdCatalogo", "Nombre") VALUES ("IDKATIOS", "TDOC", "NDOC", sId, "NOMBRE")
    ON CONFLICT ("IdLorrinix", "Tdoc", "Ndoc", "IdCatalogo") DO UPDATE SET "Nombre" = EXCLUDED."Nombre";
    RETURN sId;
END $$;
CREATE OR REPLACE PROCEDURE "SP_AUCATALOGOSADICIONALES"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar, "IDCATALOGO" integer,
    "IDADICIONAL" integer, "VALOR" varchar) LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "CatalogosXComercialAdicionales" AS a ("IdLorrinix", "Tdoc", "NDoc", "IdCatalogo", "IdAdicional", "Valor") VALUES ($1, $2, $3, $4::varchar, $5, $6)
    ON CONFLICT ("IdLorrinix", "Tdoc", "NDoc", "IdCatalogo", "IdAdicional") DO UPDATE SET "Valor" = EXCLUDED."Valor";
END $$;
CREATE OR REPLACE PROCEDURE "DELCATALOGOS"("IDKATIOS" varchar, "TDOC" varchar, "NDOC" varchar) LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM "CatalogosXComercialAdicionales" a WHERE a."IdLorrinix" = $1 AND a."Tdoc" = $2 AND a."NDoc" = $3;
    DELETE FROM "CatalogosXComercial" c WHERE c."IdLorrinix" = $1 AND c."Tdoc" = $2 AND c."Ndoc" = $3;
END $$;

-- A company's points of sale (callers: crearEmpresa, getUbicsByNdoc, getCompanyDetail; the
-- locations are M3's M3Ubicaciones and M3UbiAdicionales): the next free location number, a
-- location added (answering <row>its id</row>, or 0 when that number is taken) with its extra data,
-- the locations of an administrator deleted, and read back as JSON: an administrator's locations, and
-- one location with its company.
CREATE OR REPLACE FUNCTION "getMaxIdUbicacion"("idLorrinix" varchar) RETURNS integer LANGUAGE sql STABLE AS $$
SELECT coalesce(max(u."IDUbicacion"::integer), 0) + 1 FROM "M3Ubicaciones" u WHERE u."IdKatios" = $1 AND u."IDUbicacion" ~ '^[0-9]+$' $$;
CREATE OR REPLACE FUNCTION "addM3Ubicacion"("idLorrinix" varchar, "idUbicacion" varchar, "nombre" varchar, "tipoUbicacion" varchar,
    "tDocAdmin" varchar, "nDocAdmin" varchar, "jConfiguracion" text, "estado" varchar, "documentoId" varchar) RETURNS xml LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO "M3Ubicaciones" ("IdKatios", "IDUbicacion", "Nombre", "TipoUbicacion", "TDocAdmin", "NDocAdmin", "JConfiguracion", "Estado", "DocumentoID")
    VALUES ($1, $2, $3, coalesce(nullif($4, '')::integer, 1), $5, $6, $7, coalesce(nullif($8, '')::integer, 1), $9)
    ON CONFLICT DO NOTHING;
    RETURN xmlelement(name "row", CASE WHEN FOUND THEN $2 ELSE '0' END);
END $$;
CREATE OR REPLACE PROCEDURE "addUbiAdicionales"("idLorrinix" varchar, "idUbicacion" varchar, "atributo" varchar, "valor" varchar) LANGUAGE sql AS $$
INSERT INTO "M3UbiAdicionales" ("IdKatios", "IDUbicacion", "Atributo", "Valor") VALUES ($1, $2, $3, $4)
ON CONFLICT ("IdKatios", "IDUbicacion", "Atributo") DO UPDATE SET "Valor" = EXCLUDED."Valor" $$;
CREATE OR REPLACE PROCEDURE "deleteM3Ubic"("idLorrinix" varchar, "ndocAdmin" varchar) LANGUAGE sql AS $$
DELETE FROM "M3UbiAdicionales" a USING "M3Ubicaciones" u
WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion" AND u."IdKatios" = $1 AND u."NDocAdmin" = $2;
DELETE FROM "M3Ubicaciones" u WHERE u."IdKatios" = $1 AND u."NDocAdmin" = $2 $$;
CREATE OR REPLACE FUNCTION "PER_UbicacionJson"(u "M3Ubicaciones") RETURNS json LANGUAGE sql STABLE AS $$
SELECT json_build_object('IdUbicacion', u."IDUbicacion", 'Nombre', u."Nombre", 'TDocAdmin', u."TDocAdmin", 'NDocAdmin', u."NDocAdmin",
    'Estado', u."Estado", 'JConfiguracion', coalesce(nullif(u."JConfiguracion", ''), '{}')::json,
    'Adicionales', (SELECT coalesce(json_object_agg(a."Atributo", a."Valor"), '{}') FROM "M3UbiAdicionales" a
                    WHERE a."IdKatios" = u."IdKatios" AND a."IDUbicacion" = u."IDUbicacion")) $$;
CREATE OR REPLACE FUNCTION "getUbicacionesByNDocAdmin"("IdKatios" varchar, "NDoc" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT json_agg("PER_UbicacionJson"(u) ORDER BY u."IDUbicacion")::text FROM "M3Ubicaciones" u
WHERE u."IdKatios" = $1 AND u."NDocAdmin" = $2 HAVING count(*) > 0 $$;
CREATE OR REPLACE FUNCTION "getCompanyDetail"("IdKatios" varchar, "IdUbicacion" varchar) RETURNS SETOF text LANGUAGE sql STABLE AS $$
SELECT ("PER_UbicacionJson"(u)::jsonb || jsonb_build_object('Empresa', json_build_object('TDoc', p."TDoc", 'NDoc', p."NDoc",
    'RazonSocial', p."Nombres", 'Celular', p."Celular", 'Email', p."Email")))::text
FROM "M3Ubicaciones" u LEFT JOIN "Personas" p ON p."IdKatios" = u."IdKatios" AND p."TDoc" = u."TDocAdmin" AND p."NDoc" = u."NDocAdmin"
WHERE u."IdKatios" = $1 AND u."IDUbicacion" = $2 $$;

-- Demo rows: the company's options, and the counter that numbers invited persons (company ESCUELAS,
-- transaction 2, as invitarPersona asks for it) started where the numbers have six digits; ESCUELAS is a
-- company of this database, whose journal lists its transaction types.
INSERT INTO "KatiosConfiguracion" ("IdKatios", "PERSONAGLOBAL") VALUES ('DEMO', 0) ON CONFLICT DO NOTHING;
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('ESCUELAS', 'ESCUELAS', '900000008', 'sistema') ON CONFLICT DO NOTHING;
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CtivoFondeador", "Tipo") VALUES ('ESCUELAS', '2', 'Personas invitadas', 100000, 'SISTEMA')
ON CONFLICT DO NOTHING;

-- Demo rows of the company DEMO: the person types it defines, with the extra fields each allows.
INSERT INTO "PerTipoDef" ("IdKatios", "Id", "Descripcion") VALUES
    ('DEMO', 'CLIENTE', 'Cliente'), ('DEMO', 'COMERCIAL', 'Asesor comercial'), ('DEMO', 'PROVEEDOR', 'Proveedor'),
    ('DEMO', 'EMPLEADO', 'Empleado')
ON CONFLICT DO NOTHING;
INSERT INTO "PerTipoDefAdicional" ("IdKatios", "Id", "IdDetalle", "Descripcion") VALUES
    ('DEMO', 'CLIENTE', 'SEGMENTO', 'Segmento del cliente'), ('DEMO', 'CLIENTE', 'CUPO', 'Cupo aprobado'),
    ('DEMO', 'PROVEEDOR', 'PLAZOPAGO', 'Dias de plazo de pago'), ('DEMO', 'EMPLEADO', 'CARGO', 'Cargo')
ON CONFLICT DO NOTHING;

-- The company's offices.
INSERT INTO "Oficinas" ("IdKatios", "OFCodigo", "OFNombre", "OFDireccion", "OFTelefono", "OFEstado") VALUES
    ('DEMO', 1, 'Oficina principal', 'Calle 10 # 5-20', '6015550101', '1'),
    ('DEMO', 2, 'Oficina norte', 'Carrera 15 # 120-30', '6015550102', '1')
ON CONFLICT DO NOTHING;

-- The company VCT, whose documents Documentos signs with the identity gateway's OTP (its promissory note
-- is in 002_Documentos.sql): its Katios row (its data in this database), a person of its own and the
-- application for which FrmPdfSign's addDoc makes the note that person signs.
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('VCT', 'VCT', '900000005', 'sistema')
ON CONFLICT ("IdKatios") DO NOTHING;
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Celular", "Email", "TipoPersona") VALUES
    ('VCT', '1', '79300001', 'Victor Tovar', 'Tovar', '3009300001', 'victor.tovar@vct.example', 'NATURAL')
ON CONFLICT DO NOTHING;
INSERT INTO "SolicitudesxFondo" ("IdKatios", "IdSolicitud", "Fecha", "Valor", "Plazo", "Producto", "TDoc", "NDoc", "Descripcion") VALUES
    ('VCT', '930001', '2026-03-02', 1500000, 12, 'LIBRANZA', '1', '79300001', 'Libranza Victor Tovar')
ON CONFLICT DO NOTHING;
