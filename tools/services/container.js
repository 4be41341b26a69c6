// Creates a blob container in azurite (127.0.0.1:10000) for the development storage account, signed
// with its published Shared Key as the Azure SDK signs; one that is there already (409) is kept.
const http = require('http'), crypto = require('crypto');
const account = 'devstoreaccount1', name = process.argv[2], version = '2018-03-28';
const key = Buffer.from('Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==', 'base64');
const date = new Date().toUTCString();
const toSign = ['PUT', '', '', '', '', '', '', '', '', '', '', '', 'x-ms-date:' + date, 'x-ms-version:' + version,
    '/' + account + '/' + account + '/' + name + '\nrestype:container'].join('\n');
const signature = crypto.createHmac('sha256', key).update(toSign, 'utf8').digest('base64');
http.request({ host: '127.0.0.1', port: 10000, method: 'PUT', path: '/' + account + '/' + name + '?restype=container',
    headers: { 'x-ms-date': date, 'x-ms-version': version, 'Content-Length': 0, Authorization: 'SharedKey ' + account + ':' + signature } },
    res => {
        res.resume();
        if (res.statusCode !== 201 && res.statusCode !== 409) { console.error('container ' + name + ': ' + res.statusCode); process.exitCode = 1; }
    }).end();
