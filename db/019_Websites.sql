-- ===================================================================================================
-- The bodies that the store connectors send for a product family (the procedures named in the
-- CREARPRD and ACTOFER rows of TRXINTEGRACIONES: CP creates, AO updates; RNTienda.traerJBody and
-- RNShopify.traerJBody read @RESULT), and Rappi's menu of a brand (RNRapppi.armarMenu reads @result).
-- WS_SKUs gives each SKU of a family (of one SKP2 when given), or, given pSku (a row of RNWebsites' UPC
-- catalogue, which names the SKU as SKP1+SKP2+SKP3), that SKU, with its name, price of list 1 and stock at
-- location 1. The three store procedures that RNTienda calls pass the row's SKU on as @SKU.
-- ===================================================================================================
DROP FUNCTION IF EXISTS "WS_SKUs"(varchar, varchar, varchar);
DROP PROCEDURE IF EXISTS "WS_ProductoWoo"(varchar, varchar, varchar, varchar, text);
DROP PROCEDURE IF EXISTS "WS_ProductoVtex"(varchar, varchar, varchar, varchar, text);
DROP PROCEDURE IF EXISTS "WS_ProductoML"(varchar, varchar, varchar, varchar, text);
CREATE OR REPLACE FUNCTION "WS_SKUs"(pEmpresa varchar, pSkp1 varchar, pSkp2 varchar, pSku varchar DEFAULT '')
RETURNS TABLE (sku varchar, nombre varchar, skp2 varchar, precio numeric, cantidad integer, grupo varchar, marca varchar, ficha text)
LANGUAGE sql STABLE AS $$
    SELECT g."SKU", g."NOMBRE1", g."SKP2", l."PRECIO", coalesce(nullif(s."Valor", ''), '0')::numeric::int, p."Nombre", p."MARCA", p."FICHATECNICA"
    FROM "M3PRDGENERAL" g
    JOIN "M3PRDGRP" p ON p."IdKatios" = g."IdKatios" AND p."SKP1" = g."SKP1"
    LEFT JOIN "M3PRDLISTA" l ON l."IdKatios" = g."IdKatios" AND l."IDLISTA" = '1' AND l."SKU" = g."SKU" AND l."Lote" = g."Lote"
    LEFT JOIN "M3SaldosItemUb" s ON s."IdKatios" = g."IdKatios" AND s."Ubicacion" = '1' AND s."Item" = g."SKU" AND s."Lote" = g."Lote" AND s."Concepto" = 'CANTIDAD'
    WHERE g."IdKatios" = pEmpresa AND CASE WHEN coalesce(pSku, '') = '' THEN g."SKP1" = pSkp1 AND (coalesce(pSkp2, '') = '' OR g."SKP2" = pSkp2)
        ELSE concat(g."SKP1", g."SKP2", g."SKP3") = pSku END
    ORDER BY g."SKU"
$$;

-- WooCommerce: {"product": ..., "variations": [...]}; a family of one SKU is a simple product.
CREATE OR REPLACE PROCEDURE "WS_ProductoWoo"("IDKATIOS" varchar, "SKP1" varchar, "SKP2" varchar DEFAULT '', "TIPO" varchar DEFAULT '', "SKU" varchar DEFAULT '', INOUT "RESULT" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN count(*) = 1 THEN json_build_object('product', json_build_object('name', max(s.grupo), 'type', 'simple', 'sku', max(s.sku),
               'regular_price', max(s.precio)::text, 'manage_stock', true, 'stock_quantity', max(s.cantidad), 'description', max(s.ficha)), 'variations', json_build_array())
           WHEN count(*) > 1 THEN json_build_object('product', json_build_object('name', max(s.grupo), 'type', 'variable', 'description', max(s.ficha)),
               'variations', json_agg(json_build_object('sku', s.sku, 'regular_price', s.precio::text, 'manage_stock', true, 'stock_quantity', s.cantidad))) END::text
    INTO "RESULT" FROM "WS_SKUs"("IDKATIOS", "SKP1", "SKP2", "SKU") s;
END $$;

-- Shopify (SKP1 mode): {"RESPUESTA": [{"product": {..., "variants": [...]}}]}.
CREATE OR REPLACE PROCEDURE "WS_ProductoShopify"("IDKATIOS" varchar, "SKP1" varchar, "SKP2" varchar DEFAULT '', "TIPO" varchar DEFAULT '', INOUT "RESULT" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN count(*) > 0 THEN json_build_object('RESPUESTA', json_build_array(json_build_object('product', json_build_object('title', max(s.grupo),
               'body_html', max(s.ficha), 'vendor', max(s.marca), 'product_type', "TIPO",
               'variants', json_agg(json_build_object('sku', s.sku, 'title', s.nombre, 'price', s.precio::text, 'inventory_management', 'shopify')))))) END::text
    INTO "RESULT" FROM "WS_SKUs"("IDKATIOS", "SKP1", "SKP2") s;
END $$;

-- Shopify's offer of a SKU already in the store (SHPF_INV, SHPF_IDV): its stock (METODO CANTIDAD,
-- inventory_levels/set at location 1) or its price (PRECIO); nothing for a SKU not in the store.
CREATE OR REPLACE PROCEDURE "WS_OfertaShopify"("IDKATIOS" varchar, "SKU" varchar, "METODO" varchar, INOUT "RESULT" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN "METODO" = 'CANTIDAD' THEN json_build_object('location_id', 1, 'inventory_item_id', inv."Valor", 'available', s.cantidad)
                ELSE json_build_object('variant', json_build_object('id', idv."Valor", 'price', s.precio::text)) END::text
    INTO "RESULT"
    FROM "M3PRDGENERAL" g
    CROSS JOIN LATERAL "WS_SKUs"(g."IdKatios", g."SKP1", g."SKP2") s
    JOIN "M3PGenAdicionales" inv ON inv."IdKatios" = g."IdKatios" AND inv."SKU" = g."SKU" AND inv."Atributo" = 'SHPF_INV'
    JOIN "M3PGenAdicionales" idv ON idv."IdKatios" = g."IdKatios" AND idv."SKU" = g."SKU" AND idv."Atributo" = 'SHPF_IDV'
    WHERE g."IdKatios" = "IDKATIOS" AND g."SKU" = "WS_OfertaShopify"."SKU" AND s.sku = g."SKU";
END $$;

-- VTEX: {"product": ..., "skus": [{"RefId": SKU, ...}]}.
CREATE OR REPLACE PROCEDURE "WS_ProductoVtex"("IDKATIOS" varchar, "SKP1" varchar, "SKP2" varchar DEFAULT '', "TIPO" varchar DEFAULT '', "SKU" varchar DEFAULT '', INOUT "RESULT" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN count(*) > 0 THEN json_build_object('product', json_build_object('Name', max(s.grupo), 'RefId', "SKP1", 'BrandName', max(s.marca),
               'Description', max(s.ficha), 'IsActive', true), 'skus', json_agg(json_build_object('RefId', s.sku, 'Name', s.nombre, 'IsActive', true))) END::text
    INTO "RESULT" FROM "WS_SKUs"("IDKATIOS", "SKP1", "SKP2", "SKU") s;
END $$;

-- Mercado Libre: one item; a family of several SKUs has one variation a SKU (seller_custom_field).
CREATE OR REPLACE PROCEDURE "WS_ProductoML"("IDKATIOS" varchar, "SKP1" varchar, "SKP2" varchar DEFAULT '', "TIPO" varchar DEFAULT '', "SKU" varchar DEFAULT '', INOUT "RESULT" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN count(*) > 0 THEN json_build_object('title', max(s.grupo), 'currency_id', 'MXN', 'buying_mode', 'buy_it_now', 'condition', 'new',
               'price', min(s.precio), 'available_quantity', sum(s.cantidad), 'description', json_build_object('plain_text', max(s.ficha)),
               'seller_custom_field', CASE WHEN count(*) = 1 THEN max(s.sku) END,
               'variations', CASE WHEN count(*) > 1 THEN json_agg(json_build_object('seller_custom_field', s.sku, 'price', s.precio, 'available_quantity', s.cantidad,
                   'attribute_combinations', json_build_array(json_build_object('name', 'Presentacion', 'value_name', s.skp2)))) ELSE json_build_array() END) END::text
    INTO "RESULT" FROM "WS_SKUs"("IDKATIOS", "SKP1", "SKP2", "SKU") s;
END $$;

-- Rappi's menu of a brand (MARCA of the family; of one SKP2 when given): one item a SKU with its
-- price, in the category of its family.
CREATE OR REPLACE PROCEDURE "Get_MenuRappi"("IDKATIOS" varchar, "MARCA" varchar, "SKP2" varchar DEFAULT '', INOUT "result" text DEFAULT NULL)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
    SELECT json_build_object('items', coalesce(json_agg(json_build_object('sku', s.sku, 'name', s.nombre, 'description', s.ficha, 'price', s.precio,
               'type', 'PRODUCT', 'category', json_build_object('id', p."SKP1", 'name', p."Nombre"), 'sortingPosition', s.n) ORDER BY s.n), '[]'))::text
    INTO "result"
    FROM "M3PRDGRP" p
    CROSS JOIN LATERAL (SELECT w.*, row_number() OVER (ORDER BY p."SKP1", w.sku) AS n FROM "WS_SKUs"(p."IdKatios", p."SKP1", "SKP2") w) s
    WHERE p."IdKatios" = "IDKATIOS" AND p."MARCA" = "MARCA";
END $$;

-- ===================================================================================================
-- Websites: the demo company's connections to the marketplaces and delivery apps (Integraciones,
-- db/011, Canal WS: TramaEntrada holds the connection's credentials and base URL, all on the
-- marketplaces' replacement at 127.0.0.1:8151) and their transactions (TRXINTEGRACIONES, db/007).
-- ===================================================================================================
INSERT INTO "Integraciones" ("IdKatios", "IdConexion", "Conexion", "Canal", "TRX", "TramaEntrada") VALUES
('DEMO', 'FFRAPPI', 'RAPPI', 'WS', '', '{"client_id": "demo-rappi", "client_secret": "rappi-secreto", "audience": "http://127.0.0.1:8151/rappi", "grant_type": "client_credentials", "URLTOKEN": "http://127.0.0.1:8151/rappi/oauth/token", "URL": "http://127.0.0.1:8151/rappi", "IDUBIC": [{"IdFenvalio": "1", "IdRappi": 900100}], "Finca Demo": "900100", "Demo Casa": "900200"}'),
('DEMO', 'FFIFOOD', 'IFOOD', 'WS', '', '{"client_id": "demo-ifood", "client_secret": "ifood-secreto", "URL": "http://127.0.0.1:8151/ifood", "IDUBIC": [{"IdFenvalio": "100", "IdIfood": "ifood-demo-001"}, {"IdFenvalio": "200", "IdIfood": "ifood-demo-002"}]}'),
('DEMO', 'FFUBER', 'UBER', 'WS', '', '{"client_id": "demo-uber", "client_secret": "uber-secreto", "scopes": "eats.store eats.order", "URL": "http://127.0.0.1:8151/uber"}'),
('DEMO', 'FFDIDI', 'DIDI', 'WS', '', '{"URL": "http://127.0.0.1:8151/didi", "apps": [{"app_id": "demo-didi", "app_secret": "didi-secreto", "IDUBIC": [{"app_shop_id": "didi-100"}]}]}'),
('DEMO', 'FFJUSTO', 'JUSTO', 'WS', '', '{"URL": "http://127.0.0.1:8151/justo"}'),
('DEMO', 'FFWOO', 'WOO', 'WS', '', '{"URL": "http://127.0.0.1:8151/woo", "ConsumerKey": "ck_demo", "ConsumerSecret": "cs_demo"}'),
('DEMO', 'FFSHOPIFY', 'SHOPIFY', 'WS', '', '{"url_admin_api": "http://127.0.0.1:8151/shopify/admin/api", "access_token": "shpat_demo"}'),
('DEMO', 'FFVTEX', 'VTEX', 'WS', '', '{"URL": "http://127.0.0.1:8151/vtex", "AppKey": "vtexappkey-demo", "AppToken": "vtex-token-demo", "WAREHOUSE": "1_1", "SALESCHANNELS": ["1", "2"]}'),
('DEMO', 'FFML', 'ML', 'WS', '', '{"URL": "http://127.0.0.1:8151/ml", "access_token": "APP_USR-demo"}'),
('DEMO', 'FFAMZ', 'AMAZON', 'WS', '', '{"URLBaseAmz": "http://127.0.0.1:8151/amazon", "sellerId": "A1DEMO", "marketPlace": "A1AM78C64UM0Y8", "ClientId": "amzn1.application-oa2-client.demo",
  "ClientSecret": "amz-secreto", "refreshToken": "Atzr|demo", "RoleArn": "arn:aws:iam::100000000001:role/demo", "UserKey": "AKIADEMO0000000001", "UserSecret": "amz-clave-usuario"}')
ON CONFLICT ("IdKatios", "IdConexion", "TRX") DO UPDATE SET "TramaEntrada" = EXCLUDED."TramaEntrada";

-- RPTEMPLATEIN: the procedures that build a store's bodies (CP creates, AO updates); RPTEMPLATEOUT of
-- TOKEN: the channel's token (DiDi's shop and Justo's client hold theirs from the app's sign-up).
INSERT INTO "TRXINTEGRACIONES" ("IdKatios", "IdConexion", "TRX", "RPTEMPLATEIN", "RPTEMPLATEOUT") VALUES
('DEMO', 'FFRAPPI', 'ACTOFER', '{}', NULL), ('DEMO', 'FFRAPPI', 'TOKEN', NULL, NULL), ('DEMO', 'FFIFOOD', 'ACTOFER', '{}', NULL), ('DEMO', 'FFIFOOD', 'TOKEN', NULL, NULL),
('DEMO', 'FFUBER', 'ACTOFER', '{}', NULL), ('DEMO', 'FFUBER', 'TOKEN', NULL, NULL), ('DEMO', 'FFDIDI', 'ACTOFER', '{}', NULL),
('DEMO', 'FFDIDI', 'TOKENdidi-100', NULL, 'didi-auth-100-demo'), ('DEMO', 'FFJUSTO', 'ACTOFER', '{}', NULL), ('DEMO', 'FFJUSTO', 'TOKEN', NULL, 'justo-token-demo'),
('DEMO', 'FFWOO', 'CREARPRD', '{"CP": "WS_ProductoWoo"}', NULL), ('DEMO', 'FFWOO', 'ACTOFER', '{}', NULL),
('DEMO', 'FFSHOPIFY', 'CREARPRD', '{"CP": "WS_ProductoShopify"}', NULL), ('DEMO', 'FFSHOPIFY', 'ACTOFER', '{"AO": "WS_OfertaShopify"}', NULL),
('DEMO', 'FFVTEX', 'CREARPRD', '{"CP": "WS_ProductoVtex"}', NULL), ('DEMO', 'FFVTEX', 'ACTOFER', '{}', NULL),
('DEMO', 'FFML', 'CREARPRD', '{"CP": "WS_ProductoML"}', NULL), ('DEMO', 'FFML', 'ACTOFER', '{}', NULL), ('DEMO', 'FFAMZ', 'ACTOFER', '{}', NULL)
ON CONFLICT ("IdKatios", "IdConexion", "TRX") DO UPDATE SET "RPTEMPLATEIN" = EXCLUDED."RPTEMPLATEIN",
    "RPTEMPLATEOUT" = coalesce(EXCLUDED."RPTEMPLATEOUT", "TRXINTEGRACIONES"."RPTEMPLATEOUT");

-- The demo store's products on the apps: which families each store publishes (IDCONEXION_PB, for
-- the "**" selection) and whether each SKU is available at location 1 (DISPONIBILIDAD, Rappi and iFood).
INSERT INTO "M3PRDADICIONALES" VALUES
    ('DEMO', 'CAFE', 'FFWOO_PB', '*', 0, 0, 'PRD', now()), ('DEMO', 'TAZA', 'FFWOO_PB', '*', 0, 0, 'PRD', now())
ON CONFLICT DO NOTHING;
INSERT INTO "M3SaldosItemUb" ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto", "Valor") VALUES
    ('DEMO', '1', 'CAF250', '1', 'DISPONIBILIDAD', '1'), ('DEMO', '1', 'TAZ350', '1', 'DISPONIBILIDAD', '0'), ('DEMO', '1', 'PAQ001', '1', 'DISPONIBILIDAD', '1')
ON CONFLICT DO NOTHING;

-- ===================================================================================================
-- Websites' payment link (getLinkPago) serves only the company NIETO through its BANORTE connection:
-- NIETO's Katios row (its data in this database), its payment form 26 (Liga de pago Banorte) and that
-- form's gateway (M3FPInte, Integraciones): a TIPO2 frame whose @ markers M3's ProcesarPagoOnLineTipo2
-- fills, its link the payment page's stand-in (stubs/PagoBanorte, 127.0.0.1:8156), its confirmation M3's
-- ValidacionPagoT2.
-- ===================================================================================================
INSERT INTO "Katios" ("IdKatios", "Empresa", "IUEmpresa", "BaseDatos") VALUES ('NIETO', 'Nieto Hogar', '900000002', 'sistema')
ON CONFLICT ("IdKatios") DO NOTHING;
-- NIETO's stock is Comerssia's (M3GetCantidadBySKP1, stubs/Comerssia), by the family's reference.
INSERT INTO "M3PRDGRP" VALUES ('NIETO', 'SALA01', 'PRD', 'Sala modular', 'Nieto Hogar', NULL, NULL, 0, true) ON CONFLICT DO NOTHING;
INSERT INTO "M3PRDGENERAL" VALUES ('NIETO', 'SALA01GR', '1', 'Sala modular gris', '4101', '4102', '6101', NULL, 'SALA01', 'GRIS', NULL, NULL, NULL, 'PRD', NULL) ON CONFLICT DO NOTHING;
INSERT INTO "M3SaldosItemUb" ("IdKatios", "Ubicacion", "Item", "Lote", "Concepto", "Valor") VALUES ('NIETO', '12', 'SALA01GR', '1', 'CANTIDAD', '2') ON CONFLICT DO NOTHING;
INSERT INTO "M3FormasPago" VALUES ('NIETO', 26, 'Liga de pago Banorte', '{"CAMBIO":"0"}', '{"TIPO":"ENLINEA","PASARELA":"TIPO2"}')
ON CONFLICT DO NOTHING;
INSERT INTO "M3FPInte" VALUES ('NIETO', 26, 'BANORTE', 'PAGOLINEA') ON CONFLICT DO NOTHING;
INSERT INTO "Integraciones" ("IdKatios", "IdConexion", "Conexion", "TRX", "TramaEntrada") VALUES
('NIETO', 'M3_BANORTE', 'BANORTE', 'PAGOLINEA', '{"INTEGRACION":"TIPO2","Referencia":"@IDM3","Importe":"@VALOR","Sucursal":"@UBIC1","Moneda":"MXN",'
  '"T2Terminal":"NIETO-WEB","T2MerchantName":"Nieto Hogar","IDREF":[{"Ubicacion":"999","Terminal":"NIETO-999","MerchantName":"Nieto Hogar en linea"}],'
  '"URLOk":"http://127.0.0.1:8080/WebSites/pago/ok/@IdLorrinix-@TMIdProceso-@IdM3","URLErr":"http://127.0.0.1:8080/WebSites/pago/error/@IdLorrinix-@TMIdProceso-@IdM3",'
  '"URLPending":"http://127.0.0.1:8080/WebSites/pago/pendiente/@IdLorrinix-@TMIdProceso-@IdM3","URLConfirm":"http://127.0.0.1:8080/M3/M3/ValidacionPagoT2",'
  '"URLGateway":"http://127.0.0.1:8156/pago/@IdTransaccion"}')
ON CONFLICT ("IdKatios", "IdConexion", "TRX") DO UPDATE SET "TramaEntrada" = EXCLUDED."TramaEntrada";
