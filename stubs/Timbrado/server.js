// Stands in for the stamping services (PACs) of Mexican e-invoices that M3 calls over SOAP:
// FoliosDigitales' WSCFDI33 (TimbrarCFDI), Masteredi's TimbradoCFDStrXML, the cancellation service
// EnviarXmlCancelacionCFDIUsr (/Timbrado), and the cancellation host's REST route
// /FEMX/FEMX/CancelarFE. It validates the CFDI 3.3 it gets (its fields, its totals, a certificate
// issued by the test SAT that start.sh makes, and its Sello over the original string as the
// FirmaSAT stand-in forms it), stamps it (a new UUID, the date and the SAT's seal over the stamp)
// and keeps it; a cancellation signed (XML signature over the document) with the issuer's
// certificate cancels its UUIDs.
// State: /tmp/sistema/stubs/Timbrado (the SAT's key, stamped CFDIs, timbres.json). Port 8091.
'use strict';
const { servir } = require('../servidor');
const fs = require('fs');
const crypto = require('crypto');

const PORT = +(process.env.TIMBRADO_PORT || 8091);
const DIR = '/tmp/sistema/stubs/Timbrado';
const STATE = DIR + '/timbres.json';
fs.mkdirSync(DIR + '/cfdi', { recursive: true });
const timbres = fs.existsSync(STATE) ? JSON.parse(fs.readFileSync(STATE, 'utf8')) : {};
const satCert = new crypto.X509Certificate(fs.readFileSync(DIR + '/sat.cer'));
const satKey = fs.readFileSync(DIR + '/sat.key.pem');
const RFC_PAC = 'SPR190613I52';

function unesc(s) {
    return s.replace(/&lt;/g, '<').replace(/&gt;/g, '>').replace(/&quot;/g, '"').replace(/&apos;/g, "'")
        .replace(/&#x([0-9a-f]+);/gi, (m, h) => String.fromCodePoint(parseInt(h, 16)))
        .replace(/&#(\d+);/g, (m, d) => String.fromCodePoint(+d)).replace(/&amp;/g, '&');
}
function esc(s) { return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;'); }
// The text of the first element with this local name (any prefix), or ''.
function tag(xml, name) {
    const m = new RegExp('<(?:[\\w-]+:)?' + name + '(?:\\s[^>]*)?>([\\s\\S]*?)</(?:[\\w-]+:)?' + name + '>').exec(xml || '');
    return m ? unesc(m[1].trim()) : '';
}
// The elements of a document as a tree: { name (local), attrs: [[qualified name, value]], kids }.
function parse(xml) {
    const root = { kids: [] }, stack = [root];
    const re = /<(\/?)([\w:.-]+)((?:\s+[\w:.-]+\s*=\s*(?:"[^"]*"|'[^']*'))*)\s*(\/?)>|<[?!][\s\S]*?>/g;
    let m;
    while ((m = re.exec(xml))) {
        if (!m[2]) continue;
        if (m[1]) { stack.pop(); continue; }
        const attrs = [], ra = /([\w:.-]+)\s*=\s*(?:"([^"]*)"|'([^']*)')/g;
        let a;
        while ((a = ra.exec(m[3]))) attrs.push([a[1], unesc(a[2] !== undefined ? a[2] : a[3])]);
        const el = { name: m[2].replace(/^.*:/, ''), attrs, kids: [] };
        stack[stack.length - 1].kids.push(el);
        if (!m[4]) stack.push(el);
    }
    return root.kids[0];
}
const attr = (el, n) => { const a = el && el.attrs.find(x => x[0] === n); return a ? a[1] : ''; };
const kid = (el, n) => el && el.kids.find(k => k.name === n);
const all = (el, n, out = []) => { if (el) { if (el.name === n) out.push(el); el.kids.forEach(k => all(k, n, out)); } return out; };

// The original string as the FirmaSAT stand-in forms it: every attribute value in document order,
// whitespace collapsed, without namespace declarations, schemaLocation and the root's Sello and Certificado.
function cadena(root) {
    const v = [];
    (function walk(el) {
        for (const [n, val] of el.attrs) {
            if (n === 'xmlns' || n.startsWith('xmlns:') || n.replace(/^.*:/, '') === 'schemaLocation' || (el === root && (n === 'Sello' || n === 'Certificado'))) continue;
            const s = val.replace(/\s+/g, ' ').trim();
            if (s) v.push(s);
        }
        el.kids.forEach(walk);
    })(root);
    return '||' + v.join('|') + '||';
}
const noCertificado = c => Buffer.from(c.serialNumber, 'hex').toString('latin1');

// Why the CFDI can't be stamped (SAT's code and text), or null.
function rechazo(xml, c) {
    if (!c || c.name !== 'Comprobante' || attr(c, 'Version') !== '3.3') return '301 - XML mal formado: no es un Comprobante 3.3';
    for (const n of ['Fecha', 'Sello', 'NoCertificado', 'Certificado', 'SubTotal', 'Total', 'Moneda', 'TipoDeComprobante', 'LugarExpedicion'])
        if (!attr(c, n)) return '301 - Falta el atributo ' + n + ' del Comprobante';
    const emisor = kid(c, 'Emisor'), receptor = kid(c, 'Receptor'), conceptos = all(c, 'Concepto');
    if (!attr(emisor, 'Rfc') || !attr(emisor, 'RegimenFiscal')) return '301 - Falta el Emisor o su RegimenFiscal';
    if (!attr(receptor, 'Rfc') || !attr(receptor, 'UsoCFDI')) return '301 - Falta el Receptor o su UsoCFDI';
    if (!conceptos.length) return '301 - El Comprobante no tiene Conceptos';
    const num = (el, n) => parseFloat(attr(el, n) || '0');
    const importes = conceptos.reduce((s, k) => s + num(k, 'Importe'), 0);
    const impuestos = kid(c, 'Impuestos');
    const total = num(c, 'SubTotal') - num(c, 'Descuento') + num(impuestos, 'TotalImpuestosTrasladados') - num(impuestos, 'TotalImpuestosRetenidos');
    const tolerancia = 0.01 * conceptos.length + 0.005;
    if (Math.abs(importes - num(c, 'SubTotal')) > tolerancia) return 'CFDI33107 - El SubTotal ' + attr(c, 'SubTotal') + ' no es la suma de los importes ' + importes.toFixed(2);
    if (Math.abs(total - num(c, 'Total')) > tolerancia) return 'CFDI33109 - El Total ' + attr(c, 'Total') + ' no corresponde a ' + total.toFixed(2);
    let cert;
    try { cert = new crypto.X509Certificate(Buffer.from(attr(c, 'Certificado'), 'base64')); } catch (e) { return '305 - Certificado invalido'; }
    if (!cert.verify(satCert.publicKey)) return '308 - Certificado no expedido por el SAT';
    if (noCertificado(cert) !== attr(c, 'NoCertificado')) return '303 - NoCertificado no corresponde al Certificado';
    if (!cert.subject.includes(attr(emisor, 'Rfc'))) return '303 - El certificado no pertenece al RFC ' + attr(emisor, 'Rfc');
    if (!crypto.verify('RSA-SHA256', Buffer.from(cadena(c), 'utf8'), cert.publicKey, Buffer.from(attr(c, 'Sello'), 'base64'))) return '302 - Sello mal formado o invalido';
    if (Object.values(timbres).some(t => t.sello === attr(c, 'Sello'))) return '307 - El CFDI contiene un timbre previo';
    return null;
}

// Stamps a valid CFDI: answers { uuid, tfd (the TimbreFiscalDigital element), xml (the CFDI with it) } or { error }.
function timbrar(usuario, clave, xml) {
    if (!usuario || !clave) return { error: '401 - Usuario o contrasena invalidos' };
    const c = parse(xml), error = rechazo(xml, c);
    if (error) return { error };
    const uuid = crypto.randomUUID().toUpperCase();
    const fecha = new Date(Date.now() - new Date().getTimezoneOffset() * 60000).toISOString().slice(0, 19);
    const noCertSat = noCertificado(satCert), selloCfd = attr(c, 'Sello');
    const selloSat = crypto.sign('RSA-SHA256', Buffer.from('||1.1|' + [uuid, fecha, RFC_PAC, selloCfd, noCertSat].join('|') + '||', 'utf8'), satKey).toString('base64');
    const tfd = '<tfd:TimbreFiscalDigital xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"' +
        ' xsi:schemaLocation="http://www.sat.gob.mx/TimbreFiscalDigital http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd"' +
        ' Version="1.1" UUID="' + uuid + '" FechaTimbrado="' + fecha + '" RfcProvCertif="' + RFC_PAC + '" SelloCFD="' + esc(selloCfd) +
        '" NoCertificadoSAT="' + noCertSat + '" SelloSAT="' + selloSat + '"/>';
    const cuerpo = xml.replace(/^\s*<\?xml[^>]*\?>\s*/, '');
    const timbrado = '<?xml version="1.0" encoding="utf-8"?>' + cuerpo.replace(/<\/([\w-]+:)?Comprobante>\s*$/, (m, p) => '<' + (p || '') + 'Complemento>' + tfd + '</' + (p || '') + 'Complemento>' + m);
    fs.writeFileSync(DIR + '/cfdi/' + uuid + '.xml', timbrado);
    timbres[uuid] = { rfc: attr(kid(c, 'Emisor'), 'Rfc'), certificado: attr(c, 'Certificado'), sello: selloCfd, total: attr(c, 'Total'), fecha, estado: 'Vigente' };
    fs.writeFileSync(STATE, JSON.stringify(timbres, null, 1));
    return { uuid, tfd, xml: timbrado };
}

// Cancels the UUIDs of one issuer: the SAT's status per UUID (201 cancelled, 202 already, 203 not
// the issuer's, 205 unknown) and the message (the acceptance text when all were cancelled).
function cancelar(rfc, uuids, certificado) {
    const folios = uuids.map(u => {
        const t = timbres[u.toUpperCase()];
        const estatus = !t ? '205' : t.rfc !== rfc || (certificado && t.certificado !== certificado) ? '203' : t.estado === 'Cancelado' ? '202' : '201';
        if (estatus === '201') Object.assign(t, { estado: 'Cancelado', cancelado: new Date().toISOString() });
        return { uuid: u, estatus };
    });
    fs.writeFileSync(STATE, JSON.stringify(timbres, null, 1));
    const textos = { 202: 'ya estaba cancelado', 203: 'no corresponde al emisor', 205: 'no existe' };
    const fallas = folios.filter(f => f.estatus !== '201').map(f => 'UUID ' + f.uuid + ' ' + textos[f.estatus]);
    return { folios, mensaje: fallas.length ? fallas.join('; ') : 'El archivo se proceso con exito.' };
}

// Whether the XML signature's SignatureValue is the signature, by its X509Certificate's key, of its
// SignedInfo in canonical form (with the namespaces in scope: the signature's and the prefixed ones
// of the document's root, sorted; empty elements written whole).
function firmada(xml) {
    const m = /<SignedInfo>[\s\S]*?<\/SignedInfo>/.exec(xml), cert = tag(xml, 'X509Certificate').replace(/\s+/g, '');
    if (!m || !cert) return false;
    const ns = (/<[\w:]+[^>]*>/.exec(xml.replace(/^\s*<\?[^>]*\?>/, '')) || [''])[0].match(/xmlns:[\w-]+="[^"]*"/g) || [];
    const canonico = m[0].replace('<SignedInfo>', '<SignedInfo xmlns="http://www.w3.org/2000/09/xmldsig#"' + ns.sort().map(n => ' ' + n).join('') + '>')
        .replace(/<([\w:]+)([^<>]*?) ?\/>/g, '<$1$2></$1>');
    const alg = /SignatureMethod Algorithm="[^"]*sha1"/.test(canonico) ? 'RSA-SHA1' : 'RSA-SHA256';
    // The document without its signature in canonical form (attributes sorted, namespaces first) must give the DigestValue.
    const orden = a => a[0] === 'xmlns' ? 0 : a[0].startsWith('xmlns:') ? 1 : 2;
    const escA = v => v.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;').replace(/\t/g, '&#x9;').replace(/\n/g, '&#xA;').replace(/\r/g, '&#xD;');
    const canon = el => '<' + el.name + el.attrs.slice().sort((a, b) => orden(a) - orden(b) || (a[0] < b[0] ? -1 : 1)).map(a => ' ' + a[0] + '="' + escA(a[1]) + '"').join('') +
        '>' + el.kids.filter(k => k.name !== 'Signature').map(canon).join('') + '</' + el.name + '>';
    if (crypto.createHash(/DigestMethod Algorithm="[^"]*sha1"/.test(canonico) ? 'sha1' : 'sha256').update(canon(parse(xml)), 'utf8').digest('base64') !== tag(xml, 'DigestValue')) return false;
    try { return crypto.verify(alg, Buffer.from(canonico, 'utf8'), new crypto.X509Certificate(Buffer.from(cert, 'base64')).publicKey, Buffer.from(tag(xml, 'SignatureValue'), 'base64')); }
    catch (e) { return false; }
}

function soap(res, cuerpo) {
    res.writeHead(200, { 'Content-Type': 'text/xml; charset=utf-8' });
    res.end('<s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body>' + cuerpo + '</s:Body></s:Envelope>');
}
function falla(res, texto) {
    res.writeHead(500, { 'Content-Type': 'text/xml; charset=utf-8' });
    res.end('<s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body><s:Fault><faultcode>s:Client</faultcode><faultstring>' + esc(texto) + '</faultstring></s:Fault></s:Body></s:Envelope>');
}

const operaciones = {
    // FoliosDigitales: RespuestaTFD33 with the stamped CFDI.
    TimbrarCFDI(body, res) {
        const r = timbrar(tag(body, 'usuario'), tag(body, 'password'), tag(body, 'cadenaXML'));
        const m = (n, v) => '<a:' + n + '>' + esc(v) + '</a:' + n + '>';
        soap(res, '<TimbrarCFDIResponse xmlns="http://tempuri.org/"><TimbrarCFDIResult xmlns:a="http://tempuri.org/WSCFDI33">' +
            m('CodigoRespuesta', r.error ? r.error.split(' ')[0] : '200') + m('MensajeError', r.error || '') + m('MensajeErrorDetallado', r.error || '') +
            m('OperacionExitosa', r.error ? 'false' : 'true') + m('XMLResultado', r.xml || '') + '</TimbrarCFDIResult></TimbrarCFDIResponse>');
    },
    // Masteredi: the TimbreFiscalDigital alone, or a Mensaje with the error.
    TimbradoCFDStrXML(body, res) {
        const r = timbrar(tag(body, 'strUser'), tag(body, 'strPass'), tag(body, 'strXML'));
        const texto = r.error ? '<?xml version="1.0" encoding="utf-8"?><Resultado><Mensaje>' + esc(r.error) + '</Mensaje></Resultado>' : '<?xml version="1.0" encoding="utf-8"?>' + r.tfd;
        soap(res, '<TimbradoCFDStrXMLResponse xmlns="http://tempuri.org/"><TimbradoCFDStrXMLResult>' + esc(texto) + '</TimbradoCFDStrXMLResult></TimbradoCFDStrXMLResponse>');
    },
    // The signed Cancelacion document (base64): the acknowledgement with a Mensaje.
    EnviarXmlCancelacionCFDIUsr(body, res) {
        const xml = Buffer.from(tag(body, 'xmlCancelacion'), 'base64').toString('utf8'), c = parse(xml);
        let r;
        if (!tag(body, 'strUser') || !tag(body, 'strPwd')) r = { folios: [], mensaje: 'Usuario o contrasena invalidos' };
        else if (!c || c.name !== 'Cancelacion' || !attr(c, 'RfcEmisor') || !all(c, 'Folio').length) r = { folios: [], mensaje: 'XML de cancelacion mal formado' };
        else if (!firmada(xml)) r = { folios: [], mensaje: 'La firma de la cancelacion no es valida' };
        else r = cancelar(attr(c, 'RfcEmisor'), all(c, 'Folio').map(f => attr(f, 'UUID')), tag(xml, 'X509Certificate').replace(/\s+/g, ''));
        const acuse = '<Acuse xmlns="http://cancelacfd.sat.gob.mx" Fecha="' + new Date().toISOString().slice(0, 19) + '" RfcEmisor="' + esc(attr(c, 'RfcEmisor')) + '">' +
            r.folios.map(f => '<Folios><UUID>' + esc(f.uuid) + '</UUID><EstatusUUID>' + f.estatus + '</EstatusUUID></Folios>').join('') +
            '<Mensaje>' + esc(r.mensaje) + '</Mensaje></Acuse>';
        soap(res, '<EnviarXmlCancelacionCFDIUsrResponse xmlns="http://tempuri.org/"><EnviarXmlCancelacionCFDIUsrResult>' + esc(acuse) + '</EnviarXmlCancelacionCFDIUsrResult></EnviarXmlCancelacionCFDIUsrResponse>');
    }
};

servir(PORT, (req, res, body) => {
    // The cancellation host: {"MOTIVO", "PETICION": UUIDs} for the issuer of the UUIDs; answers ERROR and DESCRIPCION.
    if (req.method === 'POST' && /^\/FEMX\/FEMX\/CancelarFE\//.test(req.url)) {
        let j = {};
        try { j = JSON.parse(body); } catch (e) { }
        const uuids = String(j.PETICION || '').split(',').filter(u => u.trim()).map(u => u.trim());
        const t = uuids.length && timbres[uuids[0].toUpperCase()];
        const r = t ? cancelar(t.rfc, uuids) : { mensaje: 'UUID ' + (uuids[0] || '-') + ' no existe' };
        res.writeHead(200, { 'Content-Type': 'application/xml; charset=utf-8' });
        return res.end('<ERROR>' + (r.mensaje.includes('exito') ? 0 : 1) + '</ERROR><DESCRIPCION>' + esc(r.mensaje) + '</DESCRIPCION>');
    }
    const accion = String(req.headers.soapaction || '').replace(/"/g, '').replace(/^.*\//, '');
    if (req.method !== 'POST' || !operaciones[accion]) return falla(res, 'Operacion no soportada: ' + req.method + ' ' + req.url + ' ' + accion);
    operaciones[accion](body, res);
});
