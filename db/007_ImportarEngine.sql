-- ===================================================================================================
-- TRXINTEGRACIONES: the transactions of an integration (Integraciones, db/011): per connection
-- (IdConexion) and transaction (TRX: ACTOFER, CREARPRD, TOKEN, TOKEN<shop> ...) its request template
-- (RPTEMPLATEIN), what the last call left (RPTEMPLATEOUT: the channel's access token for TOKEN) and
-- when (FUltActualizacion: the offers sent since then are sent again). Callers: ImportarEngine
-- (the token of a query), M3 (COUCHDB ACTPRDS) and Websites' connectors.
-- ===================================================================================================
CREATE TABLE IF NOT EXISTS "TRXINTEGRACIONES" (
    "IdKatios"          varchar(20) NOT NULL,
    "IdConexion"        varchar(30) NOT NULL,
    "TRX"               varchar(40) NOT NULL,
    "RPTEMPLATEIN"      text,
    "RPTEMPLATEOUT"     text,
    "FUltActualizacion" timestamp   DEFAULT '2000-01-01',
    "IdLorrinix"        varchar(20) GENERATED ALWAYS AS ("IdKatios") STORED,
    PRIMARY KEY ("IdKatios", "IdConexion", "TRX")
);
