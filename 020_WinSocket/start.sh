#!/bin/bash
# Starts WinSocket (a WinForms tray program) with mono under Xvfb, in the background, and prints
# its websocket address. WINSOCKET_BIN: the build output holding WinSocket.exe (built if missing).
# Stop it with: kill $(cat <bin>/winsocket.pid) $(cat <bin>/trayer.pid) $(cat <bin>/xvfb.pid) $(cat <bin>/tarjetaamiga.pid)
set -e
cd "$(dirname "$0")"
BIN="${WINSOCKET_BIN:-src/bin/Debug}"
[ -f "$BIN/WinSocket.exe" ] || dotnet build src/WinSocket.csproj
cd "$BIN"
# The form lists the printer's paper sizes at start: without a printer it stops. A PDF printer
# (Debian's cups and printer-driver-cups-pdf) takes the receipt printer's place.
if ! lpstat -v 2>/dev/null | grep -q .; then
  pgrep -x cupsd >/dev/null || cupsd
  sleep 1
  lpadmin -p PDF -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -E 2>/dev/null
  lpadmin -d PDF
fi
# Folders that App.config names, relative to this working directory.
mkdir -p trace json pinpad/in pinpad/out pinpad/respuestas pinpad/simulacion
PORT=$(sed -n 's/.*key="PortSocket" value="\([0-9]*\)".*/\1/p' WinSocket.exe.config)
# Tarjeta Amiga card service stand-in (stubs/TarjetaAmiga), on the port of UrlTarjetaAmiga.
rm -f tarjetaamiga.pid
TAPORT=$(sed -n 's/.*key="UrlTarjetaAmiga" value="http:\/\/localhost:\([0-9]*\).*/\1/p' WinSocket.exe.config)
if [ -n "$TAPORT" ] && ! (exec 3<>/dev/tcp/127.0.0.1/$TAPORT) 2>/dev/null; then
  nohup node tarjeta-amiga.js "$TAPORT" >/dev/null 2>&1 &
  echo $! > tarjetaamiga.pid
fi
D=90
while [ -e /tmp/.X$D-lock ]; do D=$((D + 1)); done
Xvfb :$D -screen 0 1024x768x24 -nolisten tcp >/dev/null 2>&1 &
echo $! > xvfb.pid
sleep 1
# The tray icon docks in a system tray (Debian's trayer, top left); its menu holds Abrir and Salir.
DISPLAY=:$D trayer --edge top --align left --widthtype request --height 32 >/dev/null 2>&1 &
echo $! > trayer.pid
sleep 1
DISPLAY=:$D nohup mono WinSocket.exe > winsocket.log 2>&1 &
echo $! > winsocket.pid
for i in $(seq 1 60); do
  if (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; then
    echo "WinSocket: ws://localhost:$PORT/ (pid $(cat winsocket.pid), display :$D, log $(pwd)/winsocket.log)"
    exit 0
  fi
  kill -0 "$(cat winsocket.pid)" 2>/dev/null || break
  sleep 0.5
done
echo "WinSocket did not start; see $(pwd)/winsocket.log" >&2
cat winsocket.log >&2
kill "$(cat trayer.pid)" "$(cat xvfb.pid)" $(cat tarjetaamiga.pid 2>/dev/null) 2>/dev/null
exit 1
