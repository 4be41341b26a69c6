// Stand-in for the Stripe API (not Stripe): the card charge that ServGenerales' Stripe/procesar
// creates through Stripe.net, whose API base the setting StripeApiBase points here. Each charge is
// kept, with the amount, currency, source and description it was sent, and answered unpaid
// (paid false, status failed), as a payment stand-in answers. GET /v1/charges lists those kept.
const http = require('http');
const charges = [];
http.createServer((req, res) => {
    let body = '';
    req.on('data', d => body += d);
    req.on('end', () => {
        const send = (status, obj) => { res.writeHead(status, { 'Content-Type': 'application/json' }); res.end(JSON.stringify(obj)); };
        if (req.method === 'POST' && req.url === '/v1/charges') {
            const f = new URLSearchParams(body);
            if (!f.get('amount') || !f.get('currency'))
                return send(400, { error: { type: 'invalid_request_error', message: 'Missing required param: amount or currency.' } });
            const charge = { id: 'ch_' + (charges.length + 1) + '_' + Date.now(), object: 'charge', amount: Number(f.get('amount')),
                currency: f.get('currency'), description: f.get('description'), source: { id: f.get('source'), object: 'card' },
                paid: false, captured: false, status: 'failed', failure_code: 'card_declined',
                failure_message: 'Stand-in: no card network here; the charge is not paid.', created: Math.floor(Date.now() / 1000), livemode: false };
            charges.push(charge);
            return send(200, charge);
        }
        if (req.method === 'GET' && req.url.startsWith('/v1/charges')) return send(200, { object: 'list', data: charges.slice().reverse() });
        send(404, { error: { type: 'invalid_request_error', message: 'Unrecognized request URL (' + req.method + ': ' + req.url + ').' } });
    });
}).listen(8102, '127.0.0.1');
