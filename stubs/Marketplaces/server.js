// Stands in for the marketplace and delivery apps' APIs that Websites' connectors call (RNRapppi,
// RNIfood, RNUber, RNDidi ...): each channel's token endpoint issues a token to the client that
// sends its id and secret, and the calls that need one refuse a token it did not issue. iFood's
// merchants (merchants.json: the stores that the demo company has on the app, with their opening
// hours) answer their details and their status, open or closed at the hour asked. Issued tokens
// are kept in /tmp/sistema/stubs/Marketplaces/state.json. Port 8151.
'use strict';
const http = require('http');
const fs = require('fs');
const crypto = require('crypto');

const PORT = +(process.env.MARKETPLACES_PORT || 8151);
const DIR = '/tmp/sistema/stubs/Marketplaces';
const STATE = DIR + '/state.json';
fs.mkdirSync(DIR, { recursive: true });
const estado = fs.existsSync(STATE) ? JSON.parse(fs.readFileSync(STATE, 'utf8')) : { tokens: {} };
const merchants = JSON.parse(fs.readFileSync(__dirname + '/merchants.json', 'utf8'));
const guardar = () => fs.writeFileSync(STATE, JSON.stringify(estado, null, 1));

// A new token for the channel's client, or null when the id or the secret is missing.
function emitir(canal, cliente, secreto) {
    if (!cliente || !secreto) return null;
    const token = canal + '-' + crypto.randomBytes(12).toString('hex');
    estado.tokens[token] = { canal, cliente, emitido: new Date().toISOString() };
    guardar();
    return token;
}
const autorizado = (req, canal) => {
    const t = estado.tokens[(req.headers.authorization || '').replace(/^Bearer /, '')];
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

function atender(req, res, url, cuerpo) {
    const form = new URLSearchParams(cuerpo);
    let json = {};
    try { json = cuerpo && cuerpo.trim().startsWith('{') ? JSON.parse(cuerpo) : {}; } catch (e) { /* not JSON */ }
    let m;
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
    return [404, { error: 'Unknown resource ' + req.method + ' ' + url.pathname }];
}

http.createServer((req, res) => {
    let cuerpo = '';
    req.on('data', d => cuerpo += d);
    req.on('end', () => {
        const [status, respuesta] = atender(req, res, new URL(req.url, 'http://127.0.0.1'), cuerpo);
        res.writeHead(status, { 'Content-Type': 'application/json; charset=utf-8' });
        res.end(JSON.stringify(respuesta));
    });
}).listen(PORT, '127.0.0.1');
