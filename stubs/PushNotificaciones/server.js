// Stand-in for the push-notification server (not the real one) that ServGenerales' RNMensajeria
// posts to (its host the setting HostNotificacionesPush). Each notification it gets is kept with
// the time it came and the path it was posted to; GET /notificaciones lists them, newest first.
const http = require('http');
const kept = [];
http.createServer((req, res) => {
    let body = '';
    req.on('data', d => body += d);
    req.on('end', () => {
        const send = (status, obj) => { res.writeHead(status, { 'Content-Type': 'application/json' }); res.end(JSON.stringify(obj)); };
        if (req.method === 'GET' && req.url.startsWith('/notificaciones')) return send(200, kept.slice().reverse());
        if (req.method !== 'POST') return send(405, { error: 'Metodo no permitido' });
        let data;
        try { data = JSON.parse(body); } catch (e) { return send(400, { error: 'El cuerpo no es JSON: ' + e.message }); }
        const n = { id: kept.length + 1, path: req.url, recibida: new Date().toISOString(), data };
        kept.push(n);
        send(200, { success: 1, failure: 0, id: n.id });
    });
}).listen(8101, '127.0.0.1');
