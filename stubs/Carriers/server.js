// Stands in for the carriers' SOAP web services that Logistica calls (RNFedex, RNEstafeta):
// FedEx's rate, ship and track services and Estafeta's quote, label and tracking services.
// It answers the SOAP the code sends: a rate computed from the weight and the postal-code zones
// asked, a label (PNG for FedEx, PDF for Estafeta) with a new tracking number, and the tracking of
// a label it issued; an unknown tracking number answers the carrier's error. The labels it issued
// are kept in /tmp/sistema/stubs/Carriers/guias.json. Port 8154 (CARRIERS_PORT).
'use strict';
const zlib = require('zlib');
const { servir, estado } = require('../servidor');

const PORT = +(process.env.CARRIERS_PORT || 8154);
const { datos: guias, guardar } = estado('Carriers', 'guias.json');

// The text of the first element with this local name (any prefix), or '' when there is none.
function tag(xml, name) {
    const m = new RegExp('<(?:[\\w-]+:)?' + name + '(?:\\s[^>]*)?>([\\s\\S]*?)</(?:[\\w-]+:)?' + name + '>').exec(xml || '');
    return m ? m[1].trim() : '';
}
function esc(s) { return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;'); }

// Zone 1 to 8 from the distance between the first three digits of the two postal codes.
function zona(cpOrigen, cpDestino) {
    return Math.min(8, 1 + Math.floor(Math.abs(parseInt(cpOrigen.slice(0, 3), 10) - parseInt(cpDestino.slice(0, 3), 10)) / 100));
}
// The rate: a base per service, plus a price per kilo that grows with the zone.
function tarifa(peso, z, expres) {
    return ((expres ? 180 : 95) + peso * (expres ? 32 : 18) * (1 + (z - 1) * 0.25)).toFixed(2);
}
// What a shipment asks, or the reason it can't be rated.
function envio(cpOrigen, cpDestino, sPeso) {
    const peso = parseFloat(sPeso);
    if (!/^\d{5}$/.test(cpOrigen) || !/^\d{5}$/.test(cpDestino)) return { error: 'Codigo postal no valido: ' + (cpOrigen || '-') + ' / ' + (cpDestino || '-') };
    if (!(peso > 0)) return { error: 'Peso no valido: ' + (sPeso || '-') };
    return { cpOrigen, cpDestino, peso, zona: zona(cpOrigen, cpDestino) };
}
function nuevaGuia(operador, e, valor) {
    const n = Object.keys(guias).length + 1;
    const num = operador === 'FEDEX' ? String(794000000000 + Date.now() % 100000000 * 10 + n % 10)
        : (e.cpOrigen + e.cpDestino + String(Date.now()).slice(-10) + String(n).padStart(2, '0')).slice(0, 22);
    guias[num] = { operador, cpOrigen: e.cpOrigen, cpDestino: e.cpDestino, peso: e.peso, valor, fecha: new Date().toISOString() };
    guardar();
    return num;
}

// A one-page PDF that prints the lines given.
function pdf(lineas) {
    const texto = 'BT /F1 14 Tf 50 780 Td 18 TL ' + lineas.map(l => '(' + l.replace(/[()\\]/g, '') + ") '").join(' ') + ' ET';
    const objs = ['<< /Type /Catalog /Pages 2 0 R >>', '<< /Type /Pages /Kids [3 0 R] /Count 1 >>',
        '<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>',
        '<< /Length ' + texto.length + ' >>\nstream\n' + texto + '\nendstream', '<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>'];
    let out = '%PDF-1.4\n';
    const offs = objs.map((o, i) => { const off = out.length; out += (i + 1) + ' 0 obj\n' + o + '\nendobj\n'; return off; });
    const xref = out.length;
    out += 'xref\n0 ' + (objs.length + 1) + '\n0000000000 65535 f \n' + offs.map(o => String(o).padStart(10, '0') + ' 00000 n \n').join('');
    return Buffer.from(out + 'trailer\n<< /Size ' + (objs.length + 1) + ' /Root 1 0 R >>\nstartxref\n' + xref + '\n%%EOF\n', 'latin1');
}
// A PNG label at 96 dpi: the tracking number's digits drawn as bars (each digit four bits, wide bar = 1).
function png(numero) {
    const barras = [];
    for (const d of numero) for (let b = 3; b >= 0; b--) barras.push(...((d >> b) & 1 ? [1, 1, 1, 0] : [1, 0, 0]));
    const w = barras.length * 3 + 60, h = 240, filas = [];
    for (let y = 0; y < h; y++) {
        filas.push(0);
        for (let x = 0; x < w; x++) { const v = y > 30 && y < 210 && barras[Math.floor((x - 30) / 3)] ? 0 : 255; filas.push(v, v, v); }
    }
    const chunk = (tipo, datos) => {
        const b = Buffer.alloc(12 + datos.length);
        b.writeUInt32BE(datos.length, 0); b.write(tipo, 4, 'latin1'); datos.copy(b, 8);
        b.writeUInt32BE(zlib.crc32(b.subarray(4, 8 + datos.length)), 8 + datos.length);
        return b;
    };
    const ihdr = Buffer.alloc(13), phys = Buffer.alloc(9);
    ihdr.writeUInt32BE(w, 0); ihdr.writeUInt32BE(h, 4); ihdr[8] = 8; ihdr[9] = 2;
    phys.writeUInt32BE(3780, 0); phys.writeUInt32BE(3780, 4); phys[8] = 1;
    return Buffer.concat([Buffer.from([137, 80, 78, 71, 13, 10, 26, 10]), chunk('IHDR', ihdr), chunk('pHYs', phys),
        chunk('IDAT', zlib.deflateSync(Buffer.from(filas))), chunk('IEND', Buffer.alloc(0))]);
}

const SOAP = (cuerpo) => '<?xml version="1.0" encoding="utf-8"?><SOAP-ENV:Envelope xmlns:SOAP-ENV="http://schemas.xmlsoap.org/soap/envelope/"><SOAP-ENV:Body>' + cuerpo + '</SOAP-ENV:Body></SOAP-ENV:Envelope>';
const aviso = (sev, msg) => '<HighestSeverity>' + sev + '</HighestSeverity><Notifications><Severity>' + sev + '</Severity><Code>' + (sev === 'SUCCESS' ? 0 : 1000) + '</Code><Message>' + esc(msg) + '</Message></Notifications>';
const cargo = (valor) => '<TotalNetCharge><Currency>MXN</Currency><Amount>' + valor + '</Amount></TotalNetCharge>';

function fedex(xml) {
    const shipper = tag(xml, 'Shipper'), recipient = tag(xml, 'Recipient');
    const e = envio(tag(shipper, 'PostalCode'), tag(recipient, 'PostalCode'), tag(tag(xml, 'Weight'), 'Value'));
    const servicio = tag(xml, 'ServiceType') || 'FEDEX_EXPRESS_SAVER';
    const expres = servicio !== 'FEDEX_EXPRESS_SAVER' && servicio !== 'FEDEX_GROUND';
    if (/<(\w+:)?RateRequest[\s>]/.test(xml)) {
        const ns = 'xmlns="http://fedex.com/ws/rate/v28"';
        if (e.error) return SOAP('<RateReply ' + ns + '>' + aviso('ERROR', e.error) + '</RateReply>');
        return SOAP('<RateReply ' + ns + '>' + aviso('SUCCESS', 'Request was successfully processed.') + '<RateReplyDetails><ServiceType>' + esc(servicio) +
            '</ServiceType><RatedShipmentDetails><ShipmentRateDetail><RateZone>' + e.zona + '</RateZone>' + cargo(tarifa(e.peso, e.zona, expres)) +
            '</ShipmentRateDetail></RatedShipmentDetails></RateReplyDetails></RateReply>');
    }
    if (/<(\w+:)?ProcessShipmentRequest[\s>]/.test(xml)) {
        const ns = 'xmlns="http://fedex.com/ws/ship/v25"';
        if (e.error) return SOAP('<ProcessShipmentReply ' + ns + '>' + aviso('ERROR', e.error) + '</ProcessShipmentReply>');
        const valor = tarifa(e.peso, e.zona, expres), num = nuevaGuia('FEDEX', e, valor);
        return SOAP('<ProcessShipmentReply ' + ns + '>' + aviso('SUCCESS', 'Request was successfully processed.') + '<CompletedShipmentDetail><MasterTrackingId><TrackingNumber>' + num +
            '</TrackingNumber></MasterTrackingId><ShipmentRating><ShipmentRateDetails>' + cargo(valor) + '</ShipmentRateDetails></ShipmentRating><CompletedPackageDetails><Label><Parts><Image>' +
            png(num).toString('base64') + '</Image></Parts></Label></CompletedPackageDetails></CompletedShipmentDetail></ProcessShipmentReply>');
    }
    if (/<(\w+:)?TrackRequest[\s>]/.test(xml)) {
        const num = tag(tag(xml, 'PackageIdentifier'), 'Value'), g = guias[num];
        const detalle = g && g.operador === 'FEDEX'
            ? '<Notification><Severity>SUCCESS</Severity><Message>Request was successfully processed.</Message></Notification><TrackingNumber>' + num +
              '</TrackingNumber><StatusDetail><Code>OC</Code><Description>Shipment information sent to FedEx: ' + g.cpOrigen + ' to ' + g.cpDestino + ', ' + g.peso + ' KG</Description></StatusDetail>'
            : '<Notification><Severity>ERROR</Severity><Code>9040</Code><Message>This tracking number cannot be found: ' + esc(num) + '</Message></Notification><TrackingNumber>' + esc(num) + '</TrackingNumber>';
        return SOAP('<TrackReply xmlns="http://fedex.com/ws/track/v19">' + aviso('SUCCESS', 'Request was successfully processed.') + '<CompletedTrackDetails><TrackDetails>' + detalle + '</TrackDetails></CompletedTrackDetails></TrackReply>');
    }
    return null;
}

const ESOAP = (cuerpo) => '<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>' + cuerpo + '</soap:Body></soap:Envelope>';
function estafeta(xml) {
    if (/<(\w+:)?FrecuenciaCotizador[\s>]/.test(xml)) {
        const e = envio(tag(tag(xml, 'datosOrigen'), 'string'), tag(tag(xml, 'datosDestino'), 'string'), tag(xml, 'Peso'));
        const ns = 'xmlns="http://www.estafeta.com/"';
        if (e.error) return ESOAP('<FrecuenciaCotizadorResponse ' + ns + '><FrecuenciaCotizadorResult><Respuesta><Error>1</Error><MensajeError>' + esc(e.error) + '</MensajeError></Respuesta></FrecuenciaCotizadorResult></FrecuenciaCotizadorResponse>');
        const servicio = (nombre, expres) => '<TipoServicio><DescripcionServicio>' + nombre + '</DescripcionServicio><Peso>' + e.peso + '</Peso><CostoTotal>' + tarifa(e.peso, e.zona, expres) + '</CostoTotal></TipoServicio>';
        return ESOAP('<FrecuenciaCotizadorResponse ' + ns + '><FrecuenciaCotizadorResult><Respuesta><Error>000</Error><Origen><CodigoPosOri>' + e.cpOrigen + '</CodigoPosOri></Origen><Destino><CpDestino>' + e.cpDestino +
            '</CpDestino></Destino><TipoServicio>' + servicio('Terrestre', false) + servicio('Dia Sig.', true) + '</TipoServicio></Respuesta></FrecuenciaCotizadorResult></FrecuenciaCotizadorResponse>');
    }
    if (/<(\w+:)?createLabel[\s>]/.test(xml)) {
        const e = envio(tag(tag(xml, 'originInfo'), 'zipCode'), tag(tag(xml, 'destinationInfo'), 'zipCode'), tag(xml, 'weight'));
        const resp = (cuerpo) => '<soapenv:Envelope xmlns:soapenv="http://schemas.xmlsoap.org/soap/envelope/"><soapenv:Body><ns1:createLabelResponse xmlns:ns1="http://estafetalabel.webservices.estafeta.com"><createLabelReturn href="#id0"/></ns1:createLabelResponse><multiRef id="id0">' + cuerpo + '</multiRef></soapenv:Body></soapenv:Envelope>';
        if (e.error) return resp('<resultCode>1</resultCode><resultDescription>' + esc(e.error) + '</resultDescription>');
        const num = nuevaGuia('ESTAFETA', e, tarifa(e.peso, e.zona, false));
        return resp('<resultCode>0</resultCode><resultDescription>' + num + '</resultDescription><labelPDF>' +
            pdf(['ESTAFETA', 'Guia ' + num, 'Origen CP ' + e.cpOrigen, 'Destino CP ' + e.cpDestino, 'Peso ' + e.peso + ' kg']).toString('base64') + '</labelPDF>');
    }
    if (/<(\w+:)?ExecuteQuery[\s>]/.test(xml)) {
        const num = tag(tag(xml, 'waybills'), 'string'), g = guias[num];
        const res = g && g.operador === 'ESTAFETA'
            ? '<errorCode>0</errorCode><errorCodeDescriptionSPA>Consulta exitosa</errorCodeDescriptionSPA><trackingData><TrackingData><waybill>' + num + '</waybill><statusSPA>Guia documentada: ' +
              g.cpOrigen + ' a ' + g.cpDestino + ', ' + g.peso + ' kg</statusSPA></TrackingData></trackingData>'
            : '<errorCode>1</errorCode><errorCodeDescriptionSPA>No se encontro informacion de la guia ' + esc(num) + '</errorCodeDescriptionSPA>';
        return ESOAP('<ExecuteQueryResponse xmlns="http://www.estafeta.com/"><ExecuteQueryResult>' + res + '</ExecuteQueryResult></ExecuteQueryResponse>');
    }
    return null;
}

servir(PORT, (req, res, body) => {
    const out = req.method === 'POST' ? (req.url.startsWith('/fedex/') ? fedex(body) : req.url.startsWith('/estafeta/') ? estafeta(body) : null) : null;
    res.writeHead(out ? 200 : 404, { 'Content-Type': 'text/xml; charset=utf-8' });
    res.end(out || '<error>Servicio no encontrado: ' + esc(req.method + ' ' + req.url) + '</error>');
});
