#!/usr/bin/env bash
# Starts the web service and everything it needs on this machine; `bash start.sh stop` stops it.
#   PostgreSQL (schema loaded) -> SQL Server stand-in (TDS, 1433) -> SMTP sink (25)
#   -> WSValidador stand-in (8081) -> WSComprobante under xsp4 (8080)
set -euo pipefail
cd "$(dirname "$0")"
raiz=$(pwd)
datos=/var/tmp/efact
run=$datos/run

parar() {
  for p in "$run"/*.pid; do
    [ -e "$p" ] && { kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; }
  done
  bash database/pg.sh stop || true
}

if [ "${1:-}" = stop ]; then parar; exit 0; fi
parar
mkdir -p "$run" "$datos"/{xsd,repositorio,procesado,procesaok,output,log,soap}

[ -f 006_eReceptorWS/src/bin/eReceptorWS.dll ] || dotnet build eFacturacion.slnx 2>&1 | grep -E "error|Build succeeded" | sort -u
cp 007_LibreriaXMLFacturacion/xsd/*.xsd "$datos/xsd/"

# The signing keystore named by RutaRepositorio, with the alias and passwords of the seeded company.
rm -f "$datos/repositorio/almacen.jks"
keytool -genkeypair -alias efact -keyalg RSA -keysize 2048 -validity 3650 -storetype JKS \
  -dname "CN=EMPRESA DE PRUEBA, OU=20100066603, O=EMPRESA DE PRUEBA, C=PE" \
  -keystore "$datos/repositorio/almacen.jks" -storepass efactkey -keypass efactstore >/dev/null 2>&1

bash database/pg.sh start

dotnet build stubs/tds 2>&1 | grep -E "error|Build succeeded" | sort -u
dotnet stubs/tds/bin/Debug/net10.0/TdsStandIn.dll > "$run/tds.log" 2>&1 & echo $! > "$run/tds.pid"

python3 -m smtpd -n -c DebuggingServer 127.0.0.1:25 > "$datos/correo.log" 2>&1 & echo $! > "$run/smtp.pid"

export MONO_IOMAP=all
xsp4 --address 127.0.0.1 --port 8081 --root stubs/validador --nonstop > "$run/validador.log" 2>&1 & echo $! > "$run/validador.pid"
xsp4 --address 127.0.0.1 --port 8080 --root 006_eReceptorWS/src --nonstop > "$run/ws.log" 2>&1 & echo $! > "$run/ws.pid"

for i in $(seq 60); do
  curl -sf "http://127.0.0.1:8080/WSComprobante.asmx?wsdl" >/dev/null && break
  sleep 1
done
echo "WSComprobante answers at http://127.0.0.1:8080/WSComprobante.asmx"
