// Stand-in for the Tarjeta Amiga card service that WinSocket's TAMIGA message posts to
// (UrlTarjetaAmiga). A card service is not rebuilt: every request is answered that the charge was
// not made, echoing the request's second comma-separated field as its reference.
// Usage: node server.js PORT
'use strict';
const http = require('http');

http.createServer((req, res) => {
    let trama = '';
    req.setEncoding('utf8');
    req.on('data', c => trama += c);
    req.on('end', () => {
        const campos = trama.split(',');
        res.writeHead(200, { 'Content-Type': 'text/plain; charset=utf-8' });
        res.end('RECHAZADA,' + (campos.length > 1 ? campos[1] : '0') + ',Tarjeta Amiga: cargo no realizado');
    });
}).listen(+process.argv[2], '127.0.0.1');
