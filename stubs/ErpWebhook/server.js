// Stands in for the ERP's webhook that IntegracionLantelio posts to (RNWebHooks.ejecutarPost; its
// URLs and token are the demo company's ConfigWebhooks rows): POST /erp/<Collection> with a Bearer
// token receives a document (Invoices, CreditNotes, Orders, DeliveryNotes, Returns, StockTransfers,
// InventoryGenEntries/Exits), a payment (IncomingPayments) or a customer (BusinessPartners), keeps
// it with a new DocEntry and answers 201 {DocEntry, DocNum, DocTotal}; a document without lines, a
// payment without an amount or a customer without code or name answers 400, no token 401.
// GET /erp/<Collection> lists what it kept. State: /tmp/sistema/stubs/ErpWebhook/erp.json. Port 8153.
'use strict';
const { servir, json: responder, estado } = require('../servidor');

const PORT = +(process.env.ERP_PORT || 8153);
const { datos: erp, guardar } = estado('ErpWebhook', 'erp.json');

// Why the ERP refuses what it got, or null.
function rechazo(coleccion, doc) {
    if (coleccion === 'BusinessPartners') return doc.CardCode && doc.CardName ? null : 'CardCode and CardName are required';
    if (coleccion === 'IncomingPayments') {
        const total = (doc.CashSum || 0) + (doc.CreditCards || []).reduce((s, c) => s + (c.Sum || 0), 0);
        return total > 0 ? null : 'The payment has no amount';
    }
    return Array.isArray(doc.Lines) && doc.Lines.length > 0 ? null : 'The document has no lines';
}

servir(PORT, (req, res, body) => {
    const m = /^\/erp\/([A-Za-z]+)\/?$/.exec(req.url);
    if (!m) return responder(res, 404, { error: { message: 'Unknown resource ' + req.url } });
    const coleccion = m[1];
    if (req.method === 'GET') return responder(res, 200, { value: erp[coleccion] || [] });
    if (req.method !== 'POST') return responder(res, 405, { error: { message: 'Method not allowed' } });
    if (!/^Bearer \S+/.test(req.headers.authorization || '')) return responder(res, 401, { error: { message: 'Invalid session' } });
    let doc;
    try { doc = JSON.parse(body); } catch (e) { return responder(res, 400, { error: { message: 'Invalid JSON: ' + e.message } }); }
    const motivo = rechazo(coleccion, doc);
    if (motivo) return responder(res, 400, { error: { message: motivo } });
    const lista = erp[coleccion] = erp[coleccion] || [];
    const DocEntry = lista.length + 1;
    const DocTotal = (doc.Lines || []).reduce((s, l) => s + (l.Quantity || 0) * (l.PriceAfterVAT || 0), 0)
        + (doc.CashSum || 0) + (doc.CreditCards || []).reduce((s, c) => s + (c.Sum || 0), 0);
    lista.push(Object.assign({ DocEntry, DocTotal, Received: new Date().toISOString() }, doc));
    guardar();
    responder(res, 201, { DocEntry, DocNum: DocEntry, DocTotal });
});
