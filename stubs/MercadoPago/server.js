// Stands in for Mercado Pago's payments API (api.mercadopago.com) that M3's ValidacionPagoMP reads
// (its host is M3's URLMercadoPago setting). POST /v1/payments with a Bearer access token is the
// buyer's payment at the checkout: {transaction_amount, external_reference ("<company>-<process>-
// <IdM3>"), description}; it is kept with a new id and, since no card is ever charged here, the
// status "rejected". GET /v1/payments/<id>?access_token=<token> answers the payment to the token
// it was made with; another token answers 401, an unknown id 404, as the API does.
// State: /tmp/sistema/stubs/MercadoPago/payments.json. Port 8141.
'use strict';
const { servir, json: responder, estado } = require('../servidor');

const PORT = +(process.env.MP_PORT || 8141);
const { datos: pagos, guardar } = estado('MercadoPago', 'payments.json');

servir(PORT, (req, res, cuerpo) => {
    const url = new URL(req.url, 'http://127.0.0.1');
    const m = url.pathname.match(/^\/v1\/payments(?:\/(\d+))?$/);
    if (!m) return responder(res, 404, { message: 'resource not found', status: 404 });
    const token = (req.headers.authorization || '').replace(/^Bearer\s+/i, '') || url.searchParams.get('access_token') || '';
    if (!token) return responder(res, 401, { message: 'invalid access token', status: 401 });
    if (req.method === 'POST' && !m[1]) {
        let p;
        try { p = JSON.parse(cuerpo || '{}'); } catch (e) { return responder(res, 400, { message: 'invalid json', status: 400 }); }
        if (!(p.transaction_amount > 0) || !p.external_reference)
            return responder(res, 400, { message: 'transaction_amount and external_reference are required', status: 400 });
        const id = String(1000000000 + Object.keys(pagos).length + 1);
        pagos[id] = { id: +id, status: 'rejected', status_detail: 'cc_rejected_other_reason', transaction_amount: p.transaction_amount,
            external_reference: p.external_reference, description: p.description || '', date_created: new Date().toISOString(), token };
        guardar();
        const { token: _t, ...pago } = pagos[id];
        return responder(res, 201, pago);
    }
    if (req.method === 'GET' && m[1]) {
        const p = pagos[m[1]];
        if (!p) return responder(res, 404, { message: 'Payment not found', status: 404 });
        if (p.token !== token) return responder(res, 401, { message: 'invalid access token', status: 401 });
        const { token: _t, ...pago } = p;
        return responder(res, 200, pago);
    }
    responder(res, 405, { message: 'method not allowed', status: 405 });
});
