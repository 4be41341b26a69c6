// Stands in for Comerssia's stock page (srv03/srv09.comerssia.com/pdpupload/webforms/
// wfConsultaInventarios.aspx) that M3's InterfazComerssia reads for the companies that sell
// through Comerssia (its host is the URLComerssia setting). GET with pi_sIdemp (company), pi_sAlmacen
// (store) and pi_sTexto (the reference asked) answers the page whose "presentaDatos" table has one
// row per reference it holds for that store starting with the text: td id "td<reference>" and the
// quantity in the fourth cell's label. POST /_inventario {"empresa", "almacen", "referencia",
// "cantidad", "descripcion"} sets what it holds. State: /tmp/sistema/stubs/Comerssia/inventario.json.
// Port 8142.
'use strict';
const { servir, json, estado } = require('../servidor');

const PORT = +(process.env.COMERSSIA_PORT || 8142);
const { datos: inventario, guardar } = estado('Comerssia', 'inventario.json');

const xml = s => String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;');

servir(PORT, (req, res, cuerpo) => {
    const url = new URL(req.url, 'http://127.0.0.1');
    if (req.method === 'POST' && url.pathname === '/_inventario') {
        let p;
        try { p = JSON.parse(cuerpo || '{}'); } catch (e) { res.writeHead(400); return res.end('invalid json'); }
        if (!p.empresa || !p.almacen || !p.referencia || !(p.cantidad >= 0)) { res.writeHead(400); return res.end('empresa, almacen, referencia and cantidad are required'); }
        const k = p.empresa + '|' + p.almacen;
        (inventario[k] = inventario[k] || {})[p.referencia] = { cantidad: p.cantidad, descripcion: p.descripcion || p.referencia };
        guardar();
        return json(res, 200, { ok: true });
    }
    if (req.method !== 'GET' || !/wfConsultaInventarios\.aspx$/i.test(url.pathname)) { res.writeHead(404); return res.end('Not found'); }
    const q = n => url.searchParams.get(n) || '';
    const tienda = inventario[q('pi_sIdemp') + '|' + q('pi_sAlmacen')] || {};
    const texto = q('pi_sTexto').trim().toUpperCase();
    const filas = Object.keys(tienda).filter(r => texto && r.toUpperCase().startsWith(texto)).map(r =>
        '<tr><td id="td' + xml(r) + '"><label id="' + xml(r) + '">' + xml(r) + '</label></td><td>' + xml(tienda[r].descripcion) +
        '</td><td>' + xml(q('pi_sLPrecio')) + '</td><td><label>' + tienda[r].cantidad + '</label></td></tr>');
    res.writeHead(200, { 'Content-Type': 'text/html; charset=utf-8' });
    res.end('<html>\n<body>\n<form id="wfConsultaInventarios">\n<table class="presentaDatos">\n' + filas.join('\n') + '\n</table>\n</form>\n</body>\n</html>\n');
});
