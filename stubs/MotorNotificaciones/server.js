// Stand-in for the notification engine (a service outside this code in production) that sends the
// queued mail: the journal's notifications (Diario, transaction 0903 in state ESPERA: the address in
// Dato3, the page and attachments the code wrote under PathArchivosXIdDiario/<company>/<IdDiario>/
// CMENSAJE and ADJUNTO) and the MAIL notifications of the Notificaciones queue (SP_ADDNotificacion:
// DESTINATARIO/CORREO, MENSAJE/ASUNTO with CMENSAJE or the page in OUTPUT, ADJUNTOS). Every second it
// reads the queue from the database (psql), sends each mail to the SMTP server (maildev) and marks it
// ENVIADO, or ERROR with the reason; a journal notice to a mobile number goes as an SMS through the
// SMS stand-in (elibom). GET /enviadas lists what it sent.
const http = require('http'), net = require('net'), fs = require('fs'), path = require('path');
const { execFileSync } = require('child_process');
const DB = process.env.STANDIN_DB || 'sistema';
const DIARIO = process.env.PATH_ARCHIVOS_X_IDDIARIO || '/tmp/sistema/diario';
const SMTP_PORT = 1025, DE = 'soporte@notificador.example';
const enviadas = [];

function sql(q) {
    return execFileSync('psql', ['-d', DB, '-At', '-v', 'ON_ERROR_STOP=1', '-c', q], { encoding: 'utf8' }).trim();
}
const texto = (x, tag) => [...(x || '').matchAll(new RegExp('<' + tag + '>([\\s\\S]*?)</' + tag + '>', 'g'))]
    .map(m => m[1].replace(/^<!\[CDATA\[|\]\]>$/g, '').trim()).filter(v => v);
const archivo = p => p.replace(/\\/g, '/');
const archivosDe = d => fs.existsSync(d) ? fs.readdirSync(d).map(f => path.join(d, f)) : [];

function smtp(para, asunto, html, adjuntos) {
    return new Promise((ok, mal) => {
        const b = 'b' + Date.now(), partes = [];
        partes.push('--' + b + '\r\nContent-Type: text/html; charset=utf-8\r\nContent-Transfer-Encoding: base64\r\n\r\n'
            + Buffer.from(html).toString('base64').replace(/.{76}/g, '$&\r\n'));
        for (const a of adjuntos)
            partes.push('--' + b + '\r\nContent-Type: application/octet-stream; name="' + path.basename(a) + '"\r\nContent-Disposition: attachment; filename="'
                + path.basename(a) + '"\r\nContent-Transfer-Encoding: base64\r\n\r\n' + fs.readFileSync(a).toString('base64').replace(/.{76}/g, '$&\r\n'));
        const msg = 'From: ' + DE + '\r\nTo: ' + para.join(', ') + '\r\nSubject: =?utf-8?B?' + Buffer.from(asunto).toString('base64') + '?='
            + '\r\nMIME-Version: 1.0\r\nContent-Type: multipart/mixed; boundary="' + b + '"\r\n\r\n' + partes.join('\r\n') + '\r\n--' + b + '--\r\n.\r\n';
        const pasos = ['EHLO localhost', 'MAIL FROM:<' + DE + '>', ...para.map(p => 'RCPT TO:<' + p + '>'), 'DATA', msg, 'QUIT'];
        const s = net.connect(SMTP_PORT, '127.0.0.1');
        let buf = '';
        s.on('data', d => {
            buf += d;
            const ultima = buf.endsWith('\r\n') ? buf.slice(0, -2).split('\r\n').pop() : '';
            if (!/^\d{3} /.test(ultima)) return;
            const codigo = +ultima.slice(0, 3);
            buf = '';
            if (codigo >= 400) { s.destroy(); return mal(new Error('SMTP ' + codigo)); }
            const p = pasos.shift();
            if (p === undefined) { s.end(); return ok(); }
            s.write(p === msg ? p : p + '\r\n');
        });
        s.on('error', mal);
    });
}

// A notice to a mobile number goes as an SMS through the SMS provider (the SMS stand-in's elibom), with
// the company's user and password from its configuration document (pathBase/Configuracion.xml).
function sms(to, mensaje) {
    const conf = fs.existsSync('/tmp/sistema/files/Configuracion.xml') ? fs.readFileSync('/tmp/sistema/files/Configuracion.xml', 'utf8') : '';
    const x = s => String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;');
    const body = '<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><sendMessage><username>' + x(texto(conf, 'USER')[0] || '')
        + '</username><password>' + x(texto(conf, 'PASS')[0] || '') + '</password><to>' + x(to) + '</to><message>' + x(mensaje) + '</message></sendMessage></soap:Body></soap:Envelope>';
    return new Promise((ok, mal) => {
        const r = http.request({ host: '127.0.0.1', port: 8131, path: '/elibom/SendMessageWSService', method: 'POST', headers: { 'Content-Type': 'text/xml' } },
            res => { res.resume(); res.statusCode === 200 ? ok() : mal(new Error('SMS ' + res.statusCode)); });
        r.on('error', mal);
        r.end(body);
    });
}

async function enviar(tabla, id, k, para, asunto, html, adjuntos) {
    const donde = tabla === 'Diario' ? `"IdKatios" = '${k.replace(/'/g, "''")}' AND "IdDiario" = ${+id}` : `"IdNotificacion" = ${+id}`;
    try {
        if (!para.length) throw new Error('No trae el CORREO');
        if (tabla === 'Diario' && /^\+?\d{7,15}$/.test(para[0])) await sms(para[0], asunto);
        else await smtp(para, asunto, html, adjuntos);
        sql(tabla === 'Diario' ? `UPDATE "Diario" SET "Ref2" = 'ENVIADO' WHERE ${donde}` : `UPDATE "Notificaciones" SET "Estado" = 'ENVIADO' WHERE ${donde}`);
        enviadas.push({ tabla, id, k, para, asunto, adjuntos: adjuntos.map(a => path.basename(a)) });
    } catch (e) {
        const m = e.message.replace(/'/g, "''").slice(0, 400);
        sql(tabla === 'Diario' ? `UPDATE "Diario" SET "Ref2" = 'ERROR', "Observacion" = '${m}' WHERE ${donde}`
            : `UPDATE "Notificaciones" SET "Estado" = 'ERROR', "DescErro" = '${m}' WHERE ${donde}`);
    }
}

let ocupado = false;
async function ciclo() {
    if (ocupado) return;
    ocupado = true;
    try {
        const d = JSON.parse(sql(`SELECT coalesce(json_agg(json_build_object('id', "IdDiario", 'k', "IdKatios", 'para', "Dato3", 'asunto',
            coalesce(nullif("Memo", ''), "Dato2", ''))), '[]') FROM "Diario" WHERE "IdTrx" = '0903' AND "Ref2" = 'ESPERA'`));
        for (const r of d) {
            const dir = path.join(DIARIO, r.k.toUpperCase(), String(r.id));
            const pagina = archivosDe(path.join(dir, 'CMENSAJE')).find(f => /\.html?$/i.test(f));
            await enviar('Diario', r.id, r.k, (r.para || '').split(/[;,]/).map(s => s.trim()).filter(s => s), r.asunto,
                pagina ? fs.readFileSync(pagina, 'utf8') : '', archivosDe(path.join(dir, 'ADJUNTO')));
        }
        const n = JSON.parse(sql(`SELECT coalesce(json_agg(json_build_object('id', "IdNotificacion", 'k', "IdKatios", 'env', "Env", 'msg', "Msg", 'adj', "Adj")), '[]')
            FROM "Notificaciones" WHERE "Canal" = 'MAIL' AND "Estado" = 'ESPERA'`));
        for (const r of n) {
            const salida = texto(r.msg, 'OUTPUT').map(archivo).find(f => fs.existsSync(f));
            const html = texto(r.msg, 'CMENSAJE')[0] || (salida ? fs.readFileSync(salida, 'utf8') : '');
            const adj = [...(r.adj || '').matchAll(/>([^<>]+)</g)].map(m => archivo(m[1].trim())).filter(f => f && fs.existsSync(f));
            await enviar('Notificaciones', r.id, r.k, texto(r.env, 'CORREO'), texto(r.msg, 'ASUNTO')[0] || '', html, adj);
        }
    } catch (e) { console.error(e.message); }
    ocupado = false;
}
setInterval(ciclo, 1000);

http.createServer((req, res) => {
    res.setHeader('Content-Type', 'application/json');
    res.end(JSON.stringify(req.url.startsWith('/enviadas') ? enviadas : { error: 'no existe' }));
}).listen(8103, '127.0.0.1', () => console.log('notification engine stand-in on 127.0.0.1:8103'));
