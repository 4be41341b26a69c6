#!/bin/bash
# Starts the stamping services' replacement (server.js) on 127.0.0.1:8091 in the background, unless
# something already answers there. First, when they are missing, it makes with openssl the test SAT
# (a certificate authority, whose key also seals the stamps) and the demo company's test certificate
# (CSD) issued by it, as M3's code reads them from pathBase/Docs/DEMO/FacturaElectronica: the
# certificate <NoCertificado>.cer, the encrypted key CSD_DEMO.key and CSD_DEMO.pfx for the
# cancellations, password 12345678a (the names, number and password of DEMO's FEIdXEmpresa row in
# db/012_M3.sql). Log: /tmp/sistema/stubs/Timbrado.log
here=$(cd "$(dirname "$0")" && pwd)
port=8091
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
set -e
sat=/tmp/sistema/stubs/Timbrado csd=/tmp/sistema/files/Docs/DEMO/FacturaElectronica
mkdir -p "$sat" "$csd"
serie() { printf '0x'; printf '%s' "$1" | od -An -tx1 | tr -d ' \n'; }   # the number's digits as ASCII bytes
if [ ! -f "$sat/sat.cer" ] || [ ! -f "$csd/CSD_DEMO.pfx" ]; then
    t=$(mktemp -d)
    openssl req -x509 -newkey rsa:2048 -nodes -keyout "$sat/sat.key.pem" -out "$t/sat.pem" -days 3650 \
        -subj "/CN=SAT de prueba/O=Servicio de Administracion Tributaria" -set_serial "$(serie 30001000000500000000)" 2>/dev/null
    openssl x509 -in "$t/sat.pem" -outform DER -out "$sat/sat.cer"
    openssl req -newkey rsa:2048 -nodes -keyout "$t/csd.pem" -out "$t/csd.csr" -subj "/CN=EMPRESA DEMO SA DE CV/x500UniqueIdentifier=EDE200101AB1" 2>/dev/null
    openssl x509 -req -in "$t/csd.csr" -CA "$t/sat.pem" -CAkey "$sat/sat.key.pem" -set_serial "$(serie 30001000000500000001)" -days 3650 -out "$t/csd.crt" 2>/dev/null
    openssl x509 -in "$t/csd.crt" -outform DER -out "$csd/30001000000500000001.cer"
    openssl pkcs8 -topk8 -v2 des3 -v2prf hmacWithSHA1 -in "$t/csd.pem" -outform DER -out "$csd/CSD_DEMO.key" -passout pass:12345678a
    openssl pkcs12 -export -legacy -in "$t/csd.crt" -inkey "$t/csd.pem" -out "$csd/CSD_DEMO.pfx" -passout pass:12345678a
    rm -rf "$t"
fi
exec bash "$here/../../tools/start-node-stub.sh" Timbrado $port
