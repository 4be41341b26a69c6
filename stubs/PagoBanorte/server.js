// Stands in for Banorte's payment page, the URLGateway of NIETO's BANORTE integration that Websites'
// getLinkPago hands out (through M3's ProcesarPagoOnLineTipo2). GET /pago/<IdTransaccion> is the
// buyer opening the link: the page loads the payment that the merchant prepared from M3's getTrx
// (the frame M3 kept under PathXmls) and shows it. No card is ever charged here, so the payment
// stays pending and no confirmation (PAYMENT.BANORTE.COMPLETED to URLConfirm) is sent.
// An id that M3 doesn't hold answers 404. Port 8156.
'use strict';
const http = require('http');

const PORT = +(process.env.BANORTE_PORT || 8156);
const M3 = process.env.BANORTE_M3 || 'http://127.0.0.1:8080/M3/M3';

function responder(res, status, cuerpo) {
    res.writeHead(status, { 'Content-Type': 'application/json; charset=utf-8' });
    res.end(JSON.stringify(cuerpo));
}

http.createServer((req, res) => {
    const m = req.method === 'GET' && req.url.match(/^\/pago\/([^/?]+)$/);
    if (!m) return responder(res, 404, { error: 'not found' });
    const id = decodeURIComponent(m[1]);
    http.get(M3 + '/getTrx/' + encodeURIComponent(id), r => {
        let cuerpo = '';
        r.on('data', c => cuerpo += c);
        r.on('end', () => {
            if (r.statusCode !== 200) return responder(res, 404, { error: 'transaccion no encontrada', transaccion: id });
            let solicitud = JSON.parse(cuerpo);
            if (typeof solicitud === 'string') solicitud = JSON.parse(solicitud);
            responder(res, 200, { transaccion: id, estado: 'PENDIENTE', solicitud });
        });
    }).on('error', e => responder(res, 502, { error: e.message }));
}).listen(PORT, '127.0.0.1');
