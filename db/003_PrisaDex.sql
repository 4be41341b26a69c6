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
    "IdLorrinix"    varchar(20)  GENERATED ALWAYS AS ("IdKatios") STORED,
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
