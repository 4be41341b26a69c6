-- ===================================================================================================
-- Processes (ProcesosEA): the log of the processes a company runs (imports, exports, integrations),
-- written by SP_ADDProceso. Callers: PrisaDex ProcesosEa.InsertProceso (@IdLorrinix, @Archivo,
-- @Avance), RenveRex NExportarA and IntegracionLantelio RNWebHooks.addProcesoEa (@IdKatios,
-- @ErrDesc). The procedure answers the new process's id (ExecuteScalar).
-- ===================================================================================================
CREATE TABLE IF NOT EXISTS "ProcesosEA" (
    "IdKatios"      varchar(20)  NOT NULL,
    "IdProceso"     bigserial,
    "IdPlantilla"   varchar(20),
    "Data1"         text,
    "TDoc"          varchar(5),
    "NDoc"          varchar(30),
    "Estado"        varchar(20),
    "TipoArchivo"   integer,
    "TipoProceso"   varchar(30),
    "FechaI"        timestamp,
    "FechaF"        timestamp,
    "NombreArchivo" varchar(500),
    "TipoServicio"  varchar(30),
    "Archivo"       text,
    "Avance"        integer      DEFAULT 0,
    "ErrDesc"       text,
    "IdLorrinix"    varchar(20),
    PRIMARY KEY ("IdKatios", "IdProceso")
);

CREATE OR REPLACE FUNCTION "SP_ADDProceso"("IdKatios" varchar DEFAULT NULL, "IdLorrinix" varchar DEFAULT NULL, "IdPlantilla" varchar DEFAULT NULL,
    "Data1" varchar DEFAULT NULL, "TDoc" varchar DEFAULT NULL, "NDoc" varchar DEFAULT NULL, "Estado" varchar DEFAULT NULL, "TipoArchivo" integer DEFAULT NULL,
    "TipoProceso" varchar DEFAULT NULL, "FechaI" timestamp DEFAULT NULL, "NombreArchivo" varchar DEFAULT NULL, "TipoServicio" varchar DEFAULT NULL,
    "Archivo" varchar DEFAULT NULL, "Avance" integer DEFAULT NULL, "ErrDesc" varchar DEFAULT NULL)
RETURNS bigint LANGUAGE sql AS $$
    INSERT INTO "ProcesosEA" ("IdKatios", "IdPlantilla", "Data1", "TDoc", "NDoc", "Estado", "TipoArchivo", "TipoProceso", "FechaI",
                              "NombreArchivo", "TipoServicio", "Archivo", "Avance", "ErrDesc")
    VALUES (coalesce($1, $2), $3, $4, $5, $6, $7, $8, $9, coalesce($10, localtimestamp), $11, $12, $13, coalesce($14, 0), $15)
    RETURNING "IdProceso"
$$;

-- SP_GETProcesosEATblControl (servgen; ProcesosEa.tableroControl_ProcesosEA, ServGenerales'
-- process board and its filters): the company's processes started between the two dates (yyyy-MM-dd,
-- both included), of the person when ndoc (or usuario) is given, of the state, kind and service
-- given, holding the text searched in their id, template, file or error; empty filters take all.
-- Newest first.
DROP FUNCTION IF EXISTS "SP_GETProcesosEATblControl"(varchar, varchar, varchar, varchar);
CREATE OR REPLACE FUNCTION "SP_GETProcesosEATblControl"("IdLorrinix" varchar, "fechaIni" varchar, "fechaFin" varchar, "estado" varchar DEFAULT '',
    "tipoProceso" varchar DEFAULT '', "tipoServicio" varchar DEFAULT '', "usuario" varchar DEFAULT '', "busqueda" varchar DEFAULT '', "ndoc" varchar DEFAULT '')
RETURNS SETOF xml LANGUAGE sql AS $$
    SELECT xmlelement(name "ProcesosEA", xmlattributes(p."IdProceso" AS "IdProceso", p."IdPlantilla" AS "IdPlantilla", p."Estado" AS "Estado",
                      p."TipoProceso" AS "TipoProceso", p."TipoServicio" AS "TipoServicio", p."TDoc" AS "TDoc", p."NDoc" AS "NDoc",
                      p."NombreArchivo" AS "NombreArchivo", p."Avance" AS "Avance", p."FechaI" AS "FechaI", p."FechaF" AS "FechaF", p."ErrDesc" AS "ErrDesc"))
    FROM "ProcesosEA" p
    WHERE p."IdKatios" = $1 AND p."FechaI"::date BETWEEN $2::date AND $3::date AND (coalesce($9, '') = '' OR p."NDoc" = $9)
      AND (coalesce($4, '') = '' OR p."Estado" = $4) AND (coalesce($5, '') = '' OR p."TipoProceso" = $5)
      AND (coalesce($6, '') = '' OR p."TipoServicio" = $6) AND (coalesce($7, '') = '' OR p."NDoc" = $7)
      AND (coalesce($8, '') = '' OR concat_ws(' ', p."IdProceso", p."IdPlantilla", p."NombreArchivo", p."ErrDesc") ILIKE '%' || $8 || '%')
    ORDER BY p."IdProceso" DESC
$$;
