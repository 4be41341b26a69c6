// Stand-in for the two SMS services that RenveRex (and Personas through it) sends through:
// contactosolutions' SOAP services (csSmppWebServiceToken.generateToken, then
// CsSmppWebService.sendMessageOnline with that token) and elibom's SOAP service
// (elibom.SendMessageWSService.sendMessage). It listens on 127.0.0.1:8131:
//   POST /contactosolutions/...  generateToken(arg0 user, arg1 SHA-1 of the password) -> a token;
//                                sendMessageOnline(usuario, token, telefono, tipo, mensaje) -> the message id
//   POST /elibom/...             sendMessage(username, password, to, message) -> the message id (int)
//   GET  /messages[?telefono=N]  the messages kept so far, as JSON, oldest first
// A message is only kept when its request is complete (a token issued to the same user, a phone
// number of digits, a text); otherwise the answer is a SOAP fault, as the services give one.
'use strict';
const { servir } = require('../servidor');
const crypto = require('crypto');

const port = Number(process.env.SMS_PORT || 8131);
const tokens = new Map();   // token -> user it was issued to
const messages = [];

function decode(s) {
    return s.replace(/&lt;/g, '<').replace(/&gt;/g, '>').replace(/&quot;/g, '"').replace(/&apos;/g, "'")
        .replace(/&#(x?)([0-9a-fA-F]+);/g, (m, x, n) => String.fromCodePoint(parseInt(n, x ? 16 : 10)))
        .replace(/&amp;/g, '&');
}
function escape(s) {
    return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;');
}

// The operation is the first element inside soap:Body; its arguments are its child elements.
function parse(xml) {
    const body = /<(?:[\w.-]+:)?Body\b[^>]*>([\s\S]*)<\/(?:[\w.-]+:)?Body>/.exec(xml);
    if (!body) return null;
    const op = /<(?:([\w.-]+):)?([\w.-]+)\b[^>]*>/.exec(body[1]);
    if (!op) return null;
    const args = {};
    const re = /<(?:[\w.-]+:)?([\w.-]+)\b[^>]*?(?:\/>|>([\s\S]*?)<\/(?:[\w.-]+:)?\1>)/g;
    const inner = body[1].slice(op.index + op[0].length);
    let m;
    while ((m = re.exec(inner))) args[m[1]] = decode(m[2] || '');
    return { op: op[2], args };
}

function envelope(inner, encoded) {
    return '<?xml version="1.0" encoding="utf-8"?>' +
        '<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/" ' +
        'xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema">' +
        '<soap:Body' + (encoded ? ' soap:encodingStyle="http://schemas.xmlsoap.org/soap/encoding/"' : '') + '>' +
        inner + '</soap:Body></soap:Envelope>';
}
function fault(res, text) {
    res.writeHead(500, { 'Content-Type': 'text/xml; charset=utf-8' });
    res.end(envelope('<soap:Fault><faultcode>soap:Client</faultcode><faultstring>' + escape(text) +
        '</faultstring><detail/></soap:Fault>'));
}
function reply(res, op, ns, retName, value, encoded) {
    const ret = encoded ? '<' + retName + ' xsi:type="xsd:int">' + value + '</' + retName + '>'
        : '<' + retName + '>' + escape(value) + '</' + retName + '>';
    res.writeHead(200, { 'Content-Type': 'text/xml; charset=utf-8' });
    res.end(envelope('<tns:' + op + 'Response xmlns:tns="' + ns + '">' + ret + '</tns:' + op + 'Response>', encoded));
}

function keep(proveedor, usuario, telefono, tipo, mensaje) {
    const tel = String(telefono || '').trim();
    if (!/^\+?\d{7,15}$/.test(tel)) return 'numero de telefono invalido: ' + tel;
    if (!String(mensaje || '').trim()) return 'el mensaje esta vacio';
    const m = { id: messages.length + 1, proveedor, usuario, telefono: tel, tipo, mensaje, fecha: new Date().toISOString() };
    messages.push(m);
    return m;
}

function soap(req, res, xml) {
    const call = parse(xml);
    if (!call) return fault(res, 'peticion SOAP no valida');
    const a = call.args;
    if (req.url.startsWith('/elibom/')) {
        if (call.op !== 'sendMessage') return fault(res, 'operacion desconocida: ' + call.op);
        if (!a.username || !a.password) return fault(res, 'usuario o clave vacios');
        const m = keep('elibom', a.username, a.to, '', a.message);
        if (typeof m === 'string') return fault(res, m);
        return reply(res, 'sendMessage', 'http://www.elibomsms.com/sendmessage', 'sendMessageReturn', m.id, true);
    }
    if (req.url.startsWith('/contactosolutions/')) {
        if (call.op === 'generateToken') {
            // arg1 is the SHA-1 hex of the password (passwordEncryptSHA).
            if (!a.arg0 || !/^[0-9a-fA-F]{40}$/.test(a.arg1 || '')) return fault(res, 'usuario o clave no validos');
            const token = crypto.createHash('sha256').update(a.arg0 + ':' + a.arg1 + ':' + crypto.randomBytes(8).toString('hex')).digest('hex');
            tokens.set(token, a.arg0);
            return reply(res, 'generateToken', 'http://contactosolutions.com/', 'return', token, false);
        }
        if (call.op === 'sendMessageOnline') {
            if (tokens.get(a.token) !== a.usuario) return fault(res, 'token no valido para el usuario ' + a.usuario);
            const m = keep('contactosolutions', a.usuario, a.telefono, a.tipo, a.mensaje);
            if (typeof m === 'string') return fault(res, m);
            return reply(res, 'sendMessageOnline', 'http://service.sms.contactosolutions.com/', 'return', String(m.id), false);
        }
        return fault(res, 'operacion desconocida: ' + call.op);
    }
    res.writeHead(404).end();
}

servir(port, (req, res, body) => {
    const url = new URL(req.url, 'http://127.0.0.1');
    if (req.method === 'GET' && url.pathname === '/messages') {
        const tel = url.searchParams.get('telefono');
        res.writeHead(200, { 'Content-Type': 'application/json; charset=utf-8' });
        return res.end(JSON.stringify(tel ? messages.filter(m => m.telefono === tel) : messages));
    }
    if (req.method !== 'POST') return res.writeHead(405).end();
    soap(req, res, body);
});
