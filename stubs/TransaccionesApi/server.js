// Stands in for the transactions API that Websites' accounting export to Helisa reads
// (RNWebsites.GenerarHelisa: GET /Transactions/Helisa/{trx}?IDKATIOS=..&parameters=DETIMP,DETPER).
// It keeps each transaction it receives (POST /Transactions/Helisa/{trx}?IDKATIOS=.., the JSON of
// the sale: number, date_calendar, persons, id, idLocation, items, data) in
// /tmp/sistema/stubs/TransaccionesApi/<IDKATIOS>/<trx>.json and answers it back, with the persons
// only when DETPER is asked and the items' taxes only when DETIMP is. Port 8155.
'use strict';
const fs = require('fs');
const { servir, json } = require('../servidor');
const path = require('path');

const PORT = +(process.env.TRANSACCIONES_PORT || 8155);
const DIR = '/tmp/sistema/stubs/TransaccionesApi';
const seguro = s => /^[\w.-]+$/.test(s || '');

servir(PORT, (req, res, cuerpo) => {
    const url = new URL(req.url, 'http://127.0.0.1');
    const m = /^\/Transactions\/Helisa\/([^/]+)$/.exec(url.pathname), empresa = url.searchParams.get('IDKATIOS');
    const responder = (status, o) => json(res, status, o);
    if (!m || !seguro(m[1]) || !seguro(empresa)) return responder(404, { error: 'Unknown resource ' + req.method + ' ' + url.pathname });
    const archivo = path.join(DIR, empresa, m[1] + '.json');
    if (req.method === 'POST') {
        let trx;
        try { trx = JSON.parse(cuerpo); } catch (e) { return responder(400, { error: 'JSON invalido' }); }
        fs.mkdirSync(path.dirname(archivo), { recursive: true });
        fs.writeFileSync(archivo, JSON.stringify(trx));
        return responder(201, { id: m[1] });
    }
    if (req.method !== 'GET') return responder(405, { error: 'Method not allowed' });
    if (!fs.existsSync(archivo)) return responder(404, { error: 'Transaction ' + m[1] + ' not found' });
    const trx = JSON.parse(fs.readFileSync(archivo, 'utf8')), pars = (url.searchParams.get('parameters') || '').split(',');
    if (!pars.includes('DETPER')) delete trx.persons;
    if (!pars.includes('DETIMP')) (trx.items || []).forEach(i => delete i.tax);
    responder(200, trx);
});
