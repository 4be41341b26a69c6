#!/bin/bash
# Starts the eight web apps: fastcgi-mono-server4 (the apps in host/apps.webapp) behind nginx
# (host/nginx.conf) on http://127.0.0.1:8080, both in the background. The apps' files live
# under /tmp/sistema (their Web.config says so); logs and pids go to /tmp/sistema/host.
set -e
repo=$(cd "$(dirname "$0")/.." && pwd)
run=/tmp/sistema
work=$run/host
mkdir -p "$work/tmp" "$run/files/SYNC" "$run/files/TEMP/PDF" "$run/files/Test" "$run/ftp" "$run/diario" "$run/fe" "$run/identidad" "$run/reconocer" "$run/trace"
# The demo company's configuration documents (SMS and mail settings, the state changes refused
# while an application has an active reason, how an application's folder is exported, the notices' stylesheets), in the apps' storage folder.
cp "$repo/009_RenveRex/src/Configuracion.xml" "$repo/009_RenveRex/src/ConfigValidaCausales.xml" "$repo/002_Documentos/src/configDocDEMO.json" "$run/files/"
mkdir -p "$run/files/XSL" && cp "$repo"/009_RenveRex/src/XSL/*.xsl "$run/files/XSL/"
mkdir -p "$run/files/Docs" && cp -r "$repo"/014_Personas/src/Docs/* "$repo"/012_M3/src/Docs/* "$repo"/016_ServGenerales/src/Docs/* "$repo"/002_Documentos/src/Docs/* "$repo"/015_Prestamos/src/Docs/* "$run/files/Docs/"
# The company's mail templates that ServGenerales' mailFromTemplate reads from the journal's folder (PathArchivosXIdDiario/<company>).
mkdir -p "$run/diario/DEMO" && cp "$repo"/016_ServGenerales/src/Docs/DEMO/*.xsl "$run/diario/DEMO/"
# The fill-in PDF forms (FrmPdfSign reads each from SYNC/Imagenes/<company>/xFirmar/<IdDoc>.pdf; VCT's PAGAREVCT is DEMO's PAGARE) and the demo loan's promissory note made from its form.
frm="$run/files/SYNC/Imagenes/DEMO" && mkdir -p "$frm/xFirmar" "$frm/Producto/DEMO/LIBRANZA/990001/PAGARE" && cp "$repo"/002_Documentos/src/xFirmar/*.pdf "$frm/xFirmar/"
cp -n "$frm/xFirmar/PAGARE.pdf" "$frm/Producto/DEMO/LIBRANZA/990001/PAGARE/Pagare990001.pdf"
mkdir -p "$run/files/SYNC/Imagenes/VCT/xFirmar" && cp "$frm/xFirmar/PAGARE.pdf" "$run/files/SYNC/Imagenes/VCT/xFirmar/PAGAREVCT.pdf"
# M3's gateway messages (PathXmls), its queues' folders (PathColaM3) and the Mercado Pago sellers' tokens (PathLlavesMP).
mkdir -p "$run/m3/xmls" "$run/m3/ColaM3On" "$run/m3/ColaM3Off" && cp "$repo/012_M3/src/XMLS/llaves.XML" "$run/m3/"
# The template of Websites' accounting export to Helisa (the setting PathTemplateHelisa).
cp "$repo/019_Websites/src/templateHelisa.xls" "$run/files/"
# Amazon's STS (the AWS SDK's AssumeRole in Websites' Amazon offers): the marketplaces' replacement.
export AWS_ENDPOINT_URL_STS=http://127.0.0.1:8151/amazon/sts/
# The code's paths written with \ map to the Linux folders, also when this script runs alone.
export MONO_IOMAP=all
"$repo/host/stop.sh" >/dev/null 2>&1 || true
cd "$repo"
nohup fastcgi-mono-server4 --root="$repo" --appconfigfile="$repo/host/apps.webapp" \
    --socket=tcp:127.0.0.1:9008 --logfile="$work/fastcgi.log" --loglevels=Standard \
    >"$work/fastcgi.out" 2>&1 </dev/null &
echo $! >"$work/fastcgi.pid"
nginx -p "$work/" -c "$repo/host/nginx.conf"
for i in $(seq 1 30); do
    (exec 3<>/dev/tcp/127.0.0.1/9008) 2>/dev/null && break
    sleep 1
done
echo "Web apps at http://127.0.0.1:8080/{Documentos,IntegracionLantelio,Logistica,M3,Personas,Prestamos,ServGenerales,WebSites}/ (logs in $work)"
