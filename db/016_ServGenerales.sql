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
