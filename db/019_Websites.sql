-- ===================================================================================================
-- Websites: the demo company's connections to the marketplaces and delivery apps (Integraciones,
-- db/011, Canal WS: TramaEntrada holds the connection's credentials and base URL, all on the
-- marketplaces' replacement at 127.0.0.1:8151) and their transactions (TRXINTEGRACIONES, db/007).
-- ===================================================================================================
INSERT INTO "Integraciones" ("IdKatios", "IdConexion", "Conexion", "Canal", "TRX", "TramaEntrada") VALUES
('DEMO', 'FFRAPPI', 'RAPPI', 'WS', '', '{"client_id": "demo-rappi", "client_secret": "rappi-secreto", "audience": "http://127.0.0.1:8151/rappi", "grant_type": "client_credentials", "URLTOKEN": "http://127.0.0.1:8151/rappi/oauth/token", "URL": "http://127.0.0.1:8151/rappi"}'),
('DEMO', 'FFIFOOD', 'IFOOD', 'WS', '', '{"client_id": "demo-ifood", "client_secret": "ifood-secreto", "URL": "http://127.0.0.1:8151/ifood", "IDUBIC": [{"IdFenvalio": "100", "IdIfood": "ifood-demo-001"}, {"IdFenvalio": "200", "IdIfood": "ifood-demo-002"}]}'),
('DEMO', 'FFUBER', 'UBER', 'WS', '', '{"client_id": "demo-uber", "client_secret": "uber-secreto", "scopes": "eats.store eats.order", "URL": "http://127.0.0.1:8151/uber"}'),
('DEMO', 'FFDIDI', 'DIDI', 'WS', '', '{"URL": "http://127.0.0.1:8151/didi", "apps": [{"app_id": "demo-didi", "app_secret": "didi-secreto", "IDUBIC": [{"app_shop_id": "didi-100"}]}]}')
ON CONFLICT DO NOTHING;

INSERT INTO "TRXINTEGRACIONES" ("IdKatios", "IdConexion", "TRX") VALUES
('DEMO', 'FFRAPPI', 'ACTOFER'), ('DEMO', 'FFRAPPI', 'TOKEN'), ('DEMO', 'FFIFOOD', 'ACTOFER'), ('DEMO', 'FFIFOOD', 'TOKEN'),
('DEMO', 'FFUBER', 'ACTOFER'), ('DEMO', 'FFUBER', 'TOKEN'), ('DEMO', 'FFDIDI', 'ACTOFER'), ('DEMO', 'FFDIDI', 'TOKENdidi-100')
ON CONFLICT DO NOTHING;
