// Stand-in for the identity and OTP gateway (urlGatewayTCF) that Personas' identity check
// (RNIdentidad.EvidenteStep1/EvidenteStep2) and Documentos' e-signing OTP call: a sign-in service,
// not rebuilt; this answers as it would for the data it is given. It listens on 127.0.0.1:8111:
//   POST /Gateway/Gateway/<Metodo>/<CodSRV>/PRD with a JSON body, by CodSRV:
//     1  datosValidacion (iden, nombres, primerApellido, fechaExp in ms) -> RespValidacion: resultado
//        "01" and a regValidacion when the data is complete and the date is past, else "05"
//     2  solicitudCuestionario (tipoId, identificacion, regValidacion) -> Cuestionario: questions
//        made from the data validated under that regValidacion (surname, year of issue, document)
//     3  respuestas (idCuestionario, respuesta [idPregunta, idRespuesta]) -> Evaluacion: aprobacion
//        true when every question was answered right
//     22 NumeroCelular or Correo -> Entidad.IdOtp (the code sent is kept, see /otps)
//     21 IdOtp, NumeroOtp -> Entidad.resultadoOtp "OK" when it is that OTP's code, else "ERROR"
//   GET /otps  the OTPs sent so far, as JSON (the code a person would read on the phone)
'use strict';
const { servir, json } = require('../servidor');
const crypto = require('crypto');

const port = Number(process.env.GATEWAY_PORT || 8111);
const validaciones = new Map();   // regValidacion -> the validated data
const cuestionarios = new Map();  // idCuestionario -> the right answer per question
const otps = [];

const id = () => crypto.randomBytes(6).toString('hex');
const elegir = (correcta, otras) => {
    const opciones = [correcta, ...otras.filter(o => o !== correcta)].slice(0, 4);
    for (let i = opciones.length - 1; i > 0; i--) { const j = crypto.randomInt(i + 1); [opciones[i], opciones[j]] = [opciones[j], opciones[i]]; }
    return opciones;
};

function validar(b) {
    const d = b.datosValidacion || {};
    const numero = String((d.iden || {}).numero || ''), fecha = Number(d.fechaExp);
    const completo = /^\d{4,15}$/.test(numero) && String(d.nombres || '').trim() && String(d.primerApellido || '').trim()
        && fecha > 0 && fecha < Date.now();
    if (!completo) return { RespValidacion: { resultado: '05', regValidacion: '', valApellido: 'false' } };
    const reg = id();
    validaciones.set(reg, { numero, tipo: String(d.iden.tipo || ''), apellido: String(d.primerApellido).trim().toUpperCase(),
        anio: new Date(fecha).getUTCFullYear() });
    return { RespValidacion: { resultado: '01', regValidacion: reg, valApellido: 'true', valNombre: 'true', valFechaExp: 'true' } };
}

function cuestionario(b) {
    const s = b.solicitudCuestionario || {}, v = validaciones.get(String(s.regValidacion || ''));
    if (!v || v.numero !== String(s.identificacion || '')) return { Cuestionario: null, resultado: '10', mensaje: 'Validacion no encontrada' };
    const preguntas = [
        ['¿Cuál es su primer apellido?', v.apellido, ['GOMEZ', 'RODRIGUEZ', 'MARTINEZ', 'LOPEZ', 'DIAZ']],
        ['¿En qué año expidió su documento?', String(v.anio), [v.anio - 1, v.anio + 1, v.anio - 3, v.anio + 2].map(String)],
        ['¿En qué dígitos termina su documento?', v.numero.slice(-3), ['123', '456', '789', '010'].map(x => x === v.numero.slice(-3) ? '999' : x)]
    ];
    const cid = id(), correctas = {};
    const Pregunta = preguntas.map(([texto, correcta, otras], i) => {
        const opciones = elegir(correcta, otras);
        correctas[String(i + 1)] = String(opciones.indexOf(correcta) + 1);
        return { id: String(i + 1), texto, Respuesta: opciones.map((t, k) => ({ id: String(k + 1), texto: t })) };
    });
    cuestionarios.set(cid, { correctas, numero: v.numero });
    return { Cuestionario: { id: cid, regCuestionario: s.regValidacion, Pregunta } };
}

function evaluar(b) {
    const r = b.respuestas || {}, c = cuestionarios.get(String(r.idCuestionario || ''));
    const dadas = Array.isArray(r.respuesta) ? r.respuesta : [];
    const aciertos = c ? dadas.filter(x => c.correctas[String(x.idPregunta)] === String(x.idRespuesta)).length : 0;
    const aprobacion = !!c && aciertos === Object.keys(c.correctas).length && (r.identificacion || {}).numero == c.numero;
    return { Evaluacion: { idCuestionario: r.idCuestionario || '', aprobacion: String(aprobacion), preguntasCompletas: String(aciertos) } };
}

function enviarOtp(b) {
    const destino = String(b.NumeroCelular || b.Correo || '');
    if (!destino) return { Entidad: null, Mensaje: 'Sin destino' };
    const o = { IdOtp: id(), codigo: String(crypto.randomInt(100000, 999999)), destino, fecha: new Date().toISOString() };
    otps.push(o);
    return { Entidad: { IdOtp: o.IdOtp } };
}

function validarOtp(b) {
    const o = otps.find(x => x.IdOtp === String(b.IdOtp || ''));
    return { Entidad: { resultadoOtp: o && o.codigo === String(b.NumeroOtp || '') ? 'OK' : 'ERROR' } };
}

const servicios = { '1': validar, '2': cuestionario, '3': evaluar, '22': enviarOtp, '21': validarOtp };

servir(port, (req, res, body) => {
    const send = (code, obj) => json(res, code, obj);
    if (req.method === 'GET' && req.url.startsWith('/otps')) return send(200, otps);
    const m = /^\/Gateway\/Gateway\/[^/]+\/(\d+)\/PRD/i.exec(req.url);
    if (req.method !== 'POST' || !m || !servicios[m[1]]) return send(404, { Mensaje: 'Servicio no encontrado' });
    let b;
    try { b = JSON.parse(body || '{}'); } catch (e) { return send(400, { Mensaje: 'JSON no valido' }); }
    send(200, servicios[m[1]](b));
});
