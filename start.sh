#!/usr/bin/env bash
# Starts the web service and everything it needs on this machine; `bash start.sh stop` stops it.
#   PostgreSQL (schema loaded) -> SQL Server stand-in (TDS, 1433) -> SMTP sink (25)
#   -> WSValidador stand-in (8081) -> WSComprobante (8080)
# Debian's xsp4 (4.2) does not start on Mono 6.8 (it needs the TLS classes that Mono.Security no longer has),
# so each ASP.NET site runs in Mono's FastCGI server behind nginx, both from Debian.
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
sitio() { # name, port, FastCGI port, folder
  fastcgi-mono-server4 /applications=/:"$raiz/$4/" /socket=tcp:127.0.0.1:$3 > "$run/$1.log" 2>&1 & echo $! > "$run/$1.pid"
  printf 'server { listen 127.0.0.1:%s; location / { fastcgi_pass 127.0.0.1:%s; include /etc/nginx/fastcgi_params;
    fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME $document_root$fastcgi_script_name; } }\n' $2 $3 >> "$run/nginx.conf"
}
printf 'daemon off; pid %s/nginx.run; error_log %s/nginx.log;\nevents {}\nhttp { access_log off; client_body_temp_path %s; client_max_body_size 16m;\ninclude %s/sitios.conf; }\n' \
  "$run" "$run" "$run" "$run" > "$run/nginx-main.conf"
: > "$run/nginx.conf"
sitio validador 8081 9001 stubs/validador
sitio ws 8080 9000 006_eReceptorWS/src
mv "$run/nginx.conf" "$run/sitios.conf"
nginx -c "$run/nginx-main.conf" & echo $! > "$run/nginx.pid"

for i in $(seq 60); do
  curl -sf -m 120 "http://127.0.0.1:8080/WSComprobante.asmx?wsdl" >/dev/null && break
  sleep 1
done
echo "WSComprobante answers at http://127.0.0.1:8080/WSComprobante.asmx"
