#!/bin/sh
# Stand-in for the card pinpad providers' integration apps (MIT, Yastas, BBVA, Billpocket,
# Mercado Pago). No pinpad or payment service is attached: it waits for WinSocket's request file
# (vinput.eft / vinput.txt) in PINPAD_IN and answers in PINPAD_OUT that the payment was not made.
# Folders default to pinpad/in and pinpad/out under the working directory (WinSocket's App.config).
IN="${PINPAD_IN:-pinpad/in}"
OUT="${PINPAD_OUT:-pinpad/out}"
for i in 1 2 3 4 5 6 7 8 9 10 11 12 13 14 15 16 17 18 19 20; do
  for f in "$IN/vinput.eft" "$IN/vinput.txt"; do
    if [ -f "$f" ]; then
      ref=$(cut -s -d, -f2 "$f" | tr -cd 'A-Za-z0-9_-')
      rm -f "$f"
      printf 'RECHAZADA,%s,Pago no realizado: no hay pinpad conectado\r\n' "${ref:-0}" > "$IN/voutput.tmp"
      mv "$IN/voutput.tmp" "$OUT/voutput.eft"
      exit 0
    fi
  done
  sleep 0.5
done
exit 1
