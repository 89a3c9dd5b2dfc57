#!/usr/bin/env bash
# Starts the service stand-in on 127.0.0.1 (port $PORT, 8080 by default) and the program against it,
# on $DISPLAY when there is one, else in a virtual display. Build first with ./test.sh.
set -u
cd "$(dirname "$0")"
port=${PORT:-8080}
mono stubs/service/bin/Debug/net48/service.exe "$port" stubs/service/datos.xml "$PWD/peticiones.log" &
trap 'kill $!' EXIT
export DORTETRO_URL=http://127.0.0.1:$port/mobile/act.v3.php DORTETRO_URL_BACKUP=http://127.0.0.1:$port/backup/act.v3.php
export DEVICE_MANUFACTURER=${DEVICE_MANUFACTURER-Intermec} DEVICE_MODEL=${DEVICE_MODEL-CN50} DEVICE_SERIAL_NUMBER=${DEVICE_SERIAL_NUMBER-352000000000001}
cd dortetro/src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then mono dortetro.exe; else xvfb-run -a -s "-screen 0 480x640x24" mono dortetro.exe; fi
