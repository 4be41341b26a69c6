// Stand-in for the Stripe API (not Stripe): the card charge that ServGenerales' Stripe/procesar
// creates through Stripe.net, whose API base the setting StripeApiBase points here. Each charge is
// kept, with the amount, currency, source and description it was sent, and answered unpaid
// (paid false, status failed), as a payment stand-in answers. GET /v1/charges lists those kept.
const { servir, json } = require('../servidor');
const charges = [];
servir(8102, (req, res, body) => {
    if (req.method === 'POST' && req.url === '/v1/charges') {
        const f = new URLSearchParams(body);
        if (!f.get('amount') || !f.get('currency'))
            return json(res, 400, { error: { type: 'invalid_request_error', message: 'Missing required param: amount or currency.' } });
        const charge = { id: 'ch_' + (charges.length + 1) + '_' + Date.now(), object: 'charge', amount: Number(f.get('amount')),
            currency: f.get('currency'), description: f.get('description'), source: { id: f.get('source'), object: 'card' },
            paid: false, captured: false, status: 'failed', failure_code: 'card_declined',
            failure_message: 'Stand-in: no card network here; the charge is not paid.', created: Math.floor(Date.now() / 1000), livemode: false };
        charges.push(charge);
        return json(res, 200, charge);
    }
    if (req.method === 'GET' && req.url.startsWith('/v1/charges')) return json(res, 200, { object: 'list', data: charges.slice().reverse() });
    json(res, 404, { error: { type: 'invalid_request_error', message: 'Unrecognized request URL (' + req.method + ': ' + req.url + ').' } });
});
