// Stand-in for the push-notification server (not the real one) that ServGenerales' RNMensajeria
// posts to (its host the setting HostNotificacionesPush). Each notification it gets is kept with
// the time it came and the path it was posted to; GET /notificaciones lists them, newest first.
const { servir, json } = require('../servidor');
const kept = [];
servir(8101, (req, res, body) => {
    if (req.method === 'GET' && req.url.startsWith('/notificaciones')) return json(res, 200, kept.slice().reverse());
    if (req.method !== 'POST') return json(res, 405, { error: 'Metodo no permitido' });
    let data;
    try { data = JSON.parse(body); } catch (e) { return json(res, 400, { error: 'El cuerpo no es JSON: ' + e.message }); }
    const n = { id: kept.length + 1, path: req.url, recibida: new Date().toISOString(), data };
    kept.push(n);
    json(res, 200, { success: 1, failure: 0, id: n.id });
});
