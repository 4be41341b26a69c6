// Stands in for the marketplace and delivery apps' APIs that Websites' connectors call (RNRapppi,
// RNIfood, RNUber, RNDidi, RNJusto, RNWoo, RNShopify, RNVTex, RNML, RNAmz): each channel's token endpoint
// issues a token to the client that sends its id and secret, and the calls that need one refuse a
// token it did not issue (DiDi's shops and Justo's clients hold the tokens in credenciales.json;
// WooCommerce, Shopify, VTEX and Mercado Libre take their keys from the connection). iFood's
// merchants (merchants.json: the stores that the demo company has on the app, with their opening
// hours) answer their details and their status, open or closed at the hour asked.
// Orders: a customer's order is placed with POST /<channel>/_pedidos {id, ...} (iFood: an event PLC
// for its merchant) and GET /<channel>/_pedidos/<id> shows it; each app's own calls move it on
// (taken, confirmed, ready, dispatched, cancelled), refusing an order it doesn't hold or one in the
// wrong state; iFood's events are polled and acknowledged. Catalogues: the stores keep the products,
// variations and SKUs created, their prices and stock; Rappi keeps each store's menu and
// availability, iFood each merchant's product status. State: /tmp/sistema/stubs/Marketplaces/state.json.
// Port 8151.
'use strict';
const fs = require('fs');
const crypto = require('crypto');
const { servir, estado: cargar } = require('../servidor');

const PORT = +(process.env.MARKETPLACES_PORT || 8151);
const { datos: estado, guardar } = cargar('Marketplaces', 'state.json', { tokens: {}, pedidos: {}, eventos: {}, catalogos: {}, sec: 1000 });
const merchants = JSON.parse(fs.readFileSync(__dirname + '/merchants.json', 'utf8'));
const credenciales = JSON.parse(fs.readFileSync(__dirname + '/credenciales.json', 'utf8'));

// A new token for the channel's client, or null when the id or the secret is missing.
function emitir(canal, cliente, secreto) {
    if (!cliente || !secreto) return null;
    const token = canal + '-' + crypto.randomBytes(12).toString('hex');
    estado.tokens[token] = { canal, cliente, emitido: new Date().toISOString() };
    guardar();
    return token;
}
const autorizado = (req, canal, cabecera) => {
    const t = estado.tokens[(req.headers[cabecera || 'authorization'] || '').replace(/^Bearer /, '')];
    return t && t.canal === canal;
};

function ifoodMerchant(req, res, id, detalle) {
    const m = merchants[id];
    if (!autorizado(req, 'ifood')) return [401, { code: 'Unauthorized', message: 'Invalid token' }];
    if (!m) return [404, { code: 'NotFound', message: 'Merchant not found: ' + id }];
    if (detalle) return [200, { id, name: m.name, corporateName: m.corporateName, address: m.address }];
    const hora = new Date().getHours(), abierto = hora >= m.abre && hora < m.cierra;
    return [200, [{ operation: 'DELIVERY', salesChannel: 'IFOOD', available: abierto, state: abierto ? 'OK' : 'CLOSED',
        message: { title: abierto ? 'Loja aberta' : 'Loja fechada', subtitle: 'Horario ' + m.abre + ':00-' + m.cierra + ':00' } }]];
}

// An order of the channel moved from one of the states `desde` to `a`; [status, answer].
function mover(canal, id, desde, a) {
    const p = (estado.pedidos[canal] || {})[id];
    if (!p) return [404, { code: 'NotFound', message: 'Order not found: ' + id }];
    if (!desde.includes(p.estado)) return [409, { code: 'InvalidState', message: 'Order ' + id + ' is ' + p.estado }];
    p.estado = a;
    p.historia.push({ estado: a, fecha: new Date().toISOString() });
    if (canal === 'ifood' && { CONFIRMED: 'CFM', CANCELLED: 'CAN' }[a]) evento(p, { CONFIRMED: 'CFM', CANCELLED: 'CAN' }[a]);
    guardar();
    return [202, canal === 'didi' ? { errno: 0, errmsg: 'ok', data: {} } : {}];
}
function evento(p, code) {
    (estado.eventos[p.merchant] = estado.eventos[p.merchant] || []).push({ id: 'ev-' + ++estado.sec, code, orderId: p.id, merchantId: p.merchant, createdAt: new Date().toISOString() });
}

function pedidos(req, url, json, canal, ruta) {
    let m;
    if (ruta === '/_pedidos' && req.method === 'POST') {
        if (!json.id) return [400, { message: 'id required' }];
        const p = Object.assign({}, json, { estado: 'PLACED', historia: [{ estado: 'PLACED', fecha: new Date().toISOString() }] });
        (estado.pedidos[canal] = estado.pedidos[canal] || {})[json.id] = p;
        if (canal === 'ifood') evento(p, 'PLC');
        guardar();
        return [201, p];
    }
    if ((m = /^\/_pedidos\/([^/]+)$/.exec(ruta)) && req.method === 'GET') {
        const p = (estado.pedidos[canal] || {})[m[1]];
        return p ? [200, p] : [404, { message: 'Order not found: ' + m[1] }];
    }
    if (canal === 'rappi' && (m = /^\/api\/v2\/restaurants-integrations-public-api\/orders\/([^/]+)\/(take|ready-for-pickup)$/.exec(ruta))) {
        if (!autorizado(req, 'rappi', 'x-authorization')) return [401, { message: 'Unauthorized' }];
        return m[2] === 'take' ? mover('rappi', m[1], ['PLACED'], 'TAKEN') : mover('rappi', m[1], ['TAKEN'], 'READY_FOR_PICKUP');
    }
    if (canal === 'ifood' && (m = /^\/order\/v1\.0\/(events:polling|events\/acknowledgment|orders\/([^/]+)(\/(confirm|dispatch|requestCancellation))?)$/.exec(ruta))) {
        if (!autorizado(req, 'ifood')) return [401, { code: 'Unauthorized', message: 'Invalid token' }];
        if (m[1] === 'events:polling') {
            const tipos = (url.searchParams.get('types') || '').split(',');
            const ev = (estado.eventos[req.headers['x-polling-merchants']] || []).filter(e => !e.ack && tipos.includes(e.code));
            return ev.length ? [200, ev] : [204, ''];
        }
        if (m[1] === 'events/acknowledgment') {
            const ids = (Array.isArray(json) ? json : []).map(e => e.id);
            Object.values(estado.eventos).forEach(l => l.forEach(e => { if (ids.includes(e.id)) e.ack = true; }));
            guardar();
            return [202, ''];
        }
        if (!m[3]) {
            const p = (estado.pedidos.ifood || {})[m[2]];
            return p ? [200, p] : [404, { code: 'NotFound', message: 'Order not found: ' + m[2] }];
        }
        return { confirm: () => mover('ifood', m[2], ['PLACED'], 'CONFIRMED'), dispatch: () => mover('ifood', m[2], ['CONFIRMED'], 'DISPATCHED'),
            requestCancellation: () => json.cancellationCode ? mover('ifood', m[2], ['PLACED', 'CONFIRMED'], 'CANCELLED') : [400, { message: 'cancellationCode required' }] }[m[4]]();
    }
    if (canal === 'didi' && (m = /^\/v1\/order\/order\/(confirm|ready)$/.exec(ruta))) {
        const q = url.searchParams, p = (estado.pedidos.didi || {})[q.get('order_id')];
        if (!p || credenciales.didi[p.shop_id] !== q.get('auth_token')) return [200, { errno: 10100, errmsg: 'auth_token invalid or order not found' }];
        const [, r] = m[1] === 'confirm' ? mover('didi', p.id, ['PLACED'], 'CONFIRMED') : mover('didi', p.id, ['CONFIRMED'], 'READY');
        return [200, r.errno === 0 ? r : { errno: 10200, errmsg: r.message }];
    }
    if (canal === 'uber' && (m = /^\/v1\/eats\/orders\/([^/]+)\/accept_pos_order$/.exec(ruta))) {
        if (!autorizado(req, 'uber')) return [401, { code: 'unauthorized' }];
        return mover('uber', m[1], ['PLACED'], 'ACCEPTED');
    }
    if (canal === 'justo' && (m = /^\/api\/dev\/(acceptOrder|updateOrderStatus)$/.exec(ruta))) {
        if (!Object.values(credenciales.justo).includes((req.headers.authorization || '').replace(/^Bearer /, ''))) return [401, { error: 'Unauthorized' }];
        return m[1] === 'acceptOrder' ? mover('justo', json.id, ['PLACED'], 'ACCEPTED') : mover('justo', json.id, ['ACCEPTED'], json.status || 'DELIVERED');
    }
    return null;
}

// The products of a store: a new id for each, merged on update; a SKU already in the store is refused.
function cat(canal) { return estado.catalogos[canal] = estado.catalogos[canal] || { productos: {}, menus: {}, estados: {} }; }
function nuevoId() { return ++estado.sec; }
const pagina = (l, q) => { const n = +(q.get('per_page') || 100), p = +(q.get('page') || 1); return l.slice((p - 1) * n, p * n); };
function variante(c, id) {
    for (const p of Object.values(c.productos)) { const v = (p.variations || p.variants || []).find(v => String(v.id) === String(id)); if (v) return [p, v]; }
    return [];
}
const skus = c => Object.values(c.productos).flatMap(p => [p.sku, ...(p.variations || p.variants || []).map(v => v.sku)]).filter(x => x);

function catalogos(req, url, json, canal, ruta) {
    let m, c = cat(canal);
    const listo = r => { guardar(); return r; };
    if (canal === 'woo' && (m = /^\/wp-json\/wc\/v3\/products(\/(\d+))?(\/variations(\/batch|\/(\d+))?)?$/.exec(ruta))) {
        if (!/oauth_consumer_key="[^"]+"/.test(req.headers.authorization || '')) return [401, { code: 'woocommerce_rest_cannot_view' }];
        const p = m[2] && c.productos[m[2]];
        if (m[2] && !p) return [404, { code: 'woocommerce_rest_product_invalid_id', message: 'Invalid ID.' }];
        if (!m[1]) {
            if (req.method === 'GET') return [200, pagina(Object.values(c.productos), url.searchParams)];
            if (json.sku && skus(c).includes(json.sku)) return [400, { code: 'product_invalid_sku', message: 'Invalid or duplicated SKU.' }];
            const n = Object.assign({ type: 'simple' }, json, { id: nuevoId(), price: json.regular_price || '', variations: [] });
            return listo([201, c.productos[n.id] = n]);
        }
        if (!m[3]) {
            if (req.method === 'DELETE') { delete c.productos[m[2]]; return listo([200, p]); }
            if (req.method === 'PUT') return listo([200, Object.assign(p, json, json.regular_price ? { price: json.regular_price } : {})]);
            return [200, p];
        }
        if (m[4] === '/batch') {
            const creadas = (json.create || []).map(v => Object.assign({}, v, { id: nuevoId(), price: v.regular_price || '' }));
            p.variations.push(...creadas);
            return listo([200, { create: creadas }]);
        }
        if (m[5]) {
            const v = p.variations.find(v => String(v.id) === m[5]);
            if (!v) return [404, { code: 'woocommerce_rest_product_variation_invalid_id' }];
            return listo([200, Object.assign(v, json, json.regular_price ? { price: json.regular_price } : {})]);
        }
        return [200, pagina(p.variations, url.searchParams)];
    }
    if (canal === 'shopify' && (m = /^\/admin\/api\/2023-10\/(products|inventory_levels\/set|variants\/(\d+))\.json$/.exec(ruta))) {
        if (!req.headers['x-shopify-access-token']) return [401, { errors: '[API] Invalid API key or access token' }];
        if (m[1] === 'products' && req.method === 'GET') return [200, { products: Object.values(c.productos) }];
        if (m[1] === 'products') {
            const n = Object.assign({}, json.product, { id: nuevoId() });
            if (!n.title) return [422, { errors: { title: ["can't be blank"] } }];
            n.variants = (n.variants || []).map(v => Object.assign({}, v, { id: nuevoId(), inventory_item_id: nuevoId(), inventory_quantity: 0 }));
            return listo([201, { product: c.productos[n.id] = n }]);
        }
        if (m[2]) {
            const [, v] = variante(c, m[2]);
            return v ? listo([200, { variant: Object.assign(v, json.variant) }]) : [404, { errors: 'Not Found' }];
        }
        const v = Object.values(c.productos).flatMap(p => p.variants).find(v => String(v.inventory_item_id) === String(json.inventory_item_id));
        if (!v) return [404, { errors: 'Not Found' }];
        v.inventory_quantity = json.available;
        return listo([200, { inventory_level: { inventory_item_id: v.inventory_item_id, location_id: json.location_id, available: json.available } }]);
    }
    if (canal === 'vtex' && (m = /^\/api\/(catalog\/pvt\/(product|stockkeepingunit)(\/(\d+)\/salespolicy\/(\w+))?|pricing\/prices\/(\d+)|logistics\/pvt\/inventory\/skus\/(\d+)\/warehouses\/(\w+))$/.exec(ruta))) {
        if (!req.headers['x-vtex-api-appkey'] || !req.headers['x-vtex-api-apptoken']) return [401, { Message: 'Unauthorized' }];
        if (m[2] === 'product' && !m[3]) {
            if (!json.Name) return [400, { Message: 'Name is required' }];
            const n = Object.assign({}, json, { Id: nuevoId(), skus: [], SalesChannels: [] });
            return listo([200, c.productos[n.Id] = n]);
        }
        if (m[3]) { const p = c.productos[m[4]]; if (!p) return [404, { Message: 'Product not found' }]; p.SalesChannels.push(m[5]); return listo([200, '']); }
        if (m[2] === 'stockkeepingunit' && req.method === 'GET') {
            const v = Object.values(c.productos).flatMap(p => p.skus).find(v => v.RefId === url.searchParams.get('refId'));
            return v ? [200, v] : [404, { Message: 'Sku not found' }];
        }
        if (m[2]) {
            const p = c.productos[json.ProductId];
            if (!p) return [400, { Message: 'ProductId not found' }];
            if (skus(c).includes(json.RefId) || p.skus.some(v => v.RefId === json.RefId)) return [409, { Message: 'RefId already exists' }];
            const v = Object.assign({}, json, { Id: nuevoId(), ProductId: p.Id });
            p.skus.push(v);
            return listo([200, v]);
        }
        const id = m[6] || m[7], v = Object.values(c.productos).flatMap(p => p.skus).find(v => String(v.Id) === id);
        if (!v) return [404, { Message: 'Sku not found' }];
        return listo([200, Object.assign(v, m[6] ? { price: json } : { inventario: Object.assign(v.inventario || {}, { [m[8]]: json.quantity }) })]);
    }
    if (canal === 'ml' && (m = /^\/items(\/(\w+))?(\/variations\/(\d+))?$/.exec(ruta))) {
        if (!/^Bearer .+/.test(req.headers.authorization || '')) return [401, { message: 'invalid_token' }];
        if (!m[1]) {
            if (!json.title) return [400, { message: 'title is required' }];
            const n = Object.assign({}, json, { id: 'MLM' + nuevoId(), variations: (json.variations || []).map(v => Object.assign({}, v, { id: nuevoId() })) });
            return listo([201, c.productos[n.id] = n]);
        }
        const p = c.productos[m[2]];
        if (!p) return [404, { message: 'Item with id ' + m[2] + ' not found' }];
        if (req.method === 'GET') return [200, p];
        const v = m[4] ? p.variations.find(v => String(v.id) === m[4]) : p;
        return v ? listo([200, Object.assign(v, json)]) : [404, { message: 'Variation not found' }];
    }
    if (canal === 'rappi' && (m = /^\/api\/v2\/restaurants-integrations-public-api\/(menu(\/(.+))?|availability\/stores\/items)$/.exec(ruta))) {
        if (!autorizado(req, 'rappi', 'x-authorization')) return [401, { message: 'Unauthorized' }];
        if (m[3]) return c.menus[m[3]] ? [200, c.menus[m[3]]] : [404, { message: 'Menu not found' }];
        if (req.method === 'GET') return [200, c.estados];
        if (m[1] === 'menu') {
            if (!json.storeId || !Array.isArray(json.items) || !json.items.length) return [400, { message: 'storeId and items are required' }];
            return listo([200, c.menus[json.storeId] = json]);
        }
        (Array.isArray(json) ? json : []).forEach(t => {
            const e = c.estados[t.store_integration_id] = c.estados[t.store_integration_id] || {};
            (t.items.turn_on || []).forEach(s => e[s] = 'ON'); (t.items.turn_off || []).forEach(s => e[s] = 'OFF');
        });
        return listo([200, c.estados]);
    }
    if (canal === 'ifood' && (m = /^\/catalog\/v1\.0\/merchants\/([^/]+)\/products\/status$/.exec(ruta))) {
        if (!autorizado(req, 'ifood', 'x-authorization')) return [401, { code: 'Unauthorized' }];
        if (!merchants[m[1]]) return [404, { code: 'NotFound', message: 'Merchant not found: ' + m[1] }];
        if (req.method === 'GET') return [200, c.estados[m[1]] || {}];
        const e = c.estados[m[1]] = c.estados[m[1]] || {};
        (Array.isArray(json) ? json : []).forEach(p => e[p.externalCode] = p.status);
        return listo([200, e]);
    }
    return null;
}

// Amazon: Login With Amazon's token, STS's AssumeRole (the signing keys, AWS_ENDPOINT_URL_STS) and
// the seller's listings (the seller's own listings are placed with POST /amazon/_listings {sku,
// productType, asin, price, quantity}; GET /amazon/_listings/<sku> shows one). A listings call needs
// the access token it issued, the session token and a SigV4 signature.
function amazon(req, url, json, form, ruta) {
    let m;
    const c = cat('amazon');
    if (ruta === '/auth/o2/token' && req.method === 'POST') {
        const t = json.grant_type === 'refresh_token' && json.refresh_token && emitir('amazon', json.client_id, json.client_secret);
        return t ? [200, { access_token: t, token_type: 'bearer', expires_in: 3600 }] : [400, { error: 'invalid_grant' }];
    }
    if (ruta === '/_listings' && req.method === 'POST') {
        const l = c.productos[json.sku] = { sku: json.sku, summaries: [{ asin: json.asin, productType: json.productType, marketplaceId: json.marketplaceId }],
            attributes: { purchasable_offer: [{ currency: 'MXN', our_price: [{ schedule: [{ value_with_tax: json.price }] }] }], fulfillment_availability: [{ fulfillment_channel_code: 'DEFAULT', quantity: json.quantity }] } };
        guardar();
        return [201, l];
    }
    if ((m = /^\/_listings\/(.+)$/.exec(ruta))) return c.productos[m[1]] ? [200, c.productos[m[1]]] : [404, { message: 'not found' }];
    if ((m = /^\/listings\/2021-08-01\/items\/([^/]+)\/([^/]+)$/.exec(ruta))) {
        if (!autorizado(req, 'amazon', 'x-amz-access-token') || !req.headers['x-amz-security-token'] || !/^AWS4-HMAC-SHA256 /.test(req.headers.authorization || ''))
            return [403, { errors: [{ code: 'Unauthorized', message: 'Access to requested resource is denied.' }] }];
        const l = c.productos[m[2]];
        if (!l) return [404, { errors: [{ code: 'NOT_FOUND', message: 'SKU ' + m[2] + ' not found' }] }];
        if (req.method === 'GET') return [200, l];
        (json.patches || []).forEach(p => { if (p.op === 'replace') l.attributes[p.path.replace('/attributes/', '')] = p.value; });
        guardar();
        return [200, { sku: m[2], status: 'ACCEPTED', submissionId: 'sub-' + nuevoId(), issues: [] }];
    }
    return null;
}

// STS's answer: new temporary keys for the role (they sign the listings calls).
function assumeRole(form) {
    const id = crypto.randomBytes(8).toString('hex').toUpperCase();
    return '<AssumeRoleResponse xmlns="https://sts.amazonaws.com/doc/2011-06-15/"><AssumeRoleResult><Credentials><AccessKeyId>ASIA' + id + '</AccessKeyId>'
        + '<SecretAccessKey>' + crypto.randomBytes(20).toString('hex') + '</SecretAccessKey><SessionToken>' + crypto.randomBytes(24).toString('hex') + '</SessionToken>'
        + '<Expiration>' + new Date(Date.now() + 950000).toISOString() + '</Expiration></Credentials><AssumedRoleUser><AssumedRoleId>AROA' + id + ':' + form.get('RoleSessionName')
        + '</AssumedRoleId><Arn>' + form.get('RoleArn') + '</Arn></AssumedRoleUser></AssumeRoleResult><ResponseMetadata><RequestId>' + id + '</RequestId></ResponseMetadata></AssumeRoleResponse>';
}

function atender(req, res, url, cuerpo) {
    const form = new URLSearchParams(cuerpo);
    let json = {};
    try { json = cuerpo && /^\s*[[{]/.test(cuerpo) ? JSON.parse(cuerpo.replace(/,\s*([}\]])/g, '$1')) : {}; } catch (e) { /* not JSON */ }
    let m;
    if (req.method === 'POST' && form.get('Action') === 'AssumeRole') return [200, assumeRole(form)];
    if (req.method === 'POST' && url.pathname === '/rappi/oauth/token') {
        const t = emitir('rappi', json.client_id, json.client_secret);
        return t ? [200, { access_token: t, token_type: 'Bearer', expires_in: 86400 }] : [401, { error: 'access_denied' }];
    }
    if (req.method === 'POST' && url.pathname === '/ifood/authentication/v1.0/oauth/token') {
        const t = emitir('ifood', form.get('clientId'), form.get('clientSecret'));
        return t ? [200, { accessToken: t, type: 'bearer', expiresIn: 21600 }] : [401, { error: { code: 'Unauthorized', message: 'Bad credentials' } }];
    }
    if (req.method === 'POST' && url.pathname === '/uber/oauth/v2/token') {
        const t = emitir('uber', form.get('client_id'), form.get('client_secret'));
        return t ? [200, { access_token: t, token_type: 'Bearer', expires_in: 2592000, scope: form.get('scope') }] : [401, { error: 'invalid_client' }];
    }
    if (req.method === 'GET' && url.pathname === '/didi/v1/auth/authtoken/refresh') {
        const q = url.searchParams, t = q.get('app_shop_id') && emitir('didi', q.get('app_id'), q.get('app_secret'));
        return [200, t ? { errno: 0, errmsg: 'ok', data: { auth_token: t, token_expiration_time: Math.floor(Date.now() / 1000) + 86400 } } : { errno: 10002, errmsg: 'param error' }];
    }
    if (req.method === 'GET' && (m = /^\/ifood\/merchant\/v1\.0\/merchants\/([^/]+)(\/status)?$/.exec(url.pathname))) return ifoodMerchant(req, res, m[1], !m[2]);
    const c = /^\/(\w+)(\/.*)$/.exec(url.pathname);
    const r = c && (pedidos(req, url, json, c[1], c[2]) || catalogos(req, url, json, c[1], c[2]) || (c[1] === 'amazon' && amazon(req, url, json, form, c[2])));
    if (r) return r;
    return [404, { error: 'Unknown resource ' + req.method + ' ' + url.pathname }];
}

servir(PORT, (req, res, cuerpo) => {
    const [status, respuesta] = atender(req, res, new URL(req.url, 'http://127.0.0.1'), cuerpo);
    const xml = typeof respuesta === 'string' && respuesta.startsWith('<');
    res.writeHead(status, { 'Content-Type': xml ? 'text/xml' : 'application/json; charset=utf-8' });
    res.end(respuesta === '' || xml ? respuesta : JSON.stringify(respuesta));
});
