// What the Node.js stand-ins in stubs/ share: the HTTP server on 127.0.0.1 that reads each
// request's whole body before handing it on, the JSON answer, and the state a stand-in keeps
// across restarts in /tmp/sistema/stubs/<Name>/.
'use strict';
const http = require('http');
const fs = require('fs');

exports.servir = (port, atender) => http.createServer((req, res) => {
    const partes = [];
    req.on('data', d => partes.push(d));
    req.on('end', () => atender(req, res, Buffer.concat(partes).toString('utf8')));
}).listen(port, '127.0.0.1');

exports.json = (res, status, o) => {
    res.writeHead(status, { 'Content-Type': 'application/json; charset=utf-8' });
    res.end(JSON.stringify(o));
};

// The stand-in's state in /tmp/sistema/stubs/<nombre>/<archivo> over the values given, and guardar(),
// which writes it back.
exports.estado = (nombre, archivo, inicial) => {
    const dir = '/tmp/sistema/stubs/' + nombre;
    fs.mkdirSync(dir, { recursive: true });
    const datos = Object.assign(inicial || {}, fs.existsSync(dir + '/' + archivo) ? JSON.parse(fs.readFileSync(dir + '/' + archivo, 'utf8')) : {});
    return { datos, guardar: () => fs.writeFileSync(dir + '/' + archivo, JSON.stringify(datos, null, 1)) };
};
