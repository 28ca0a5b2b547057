#!/usr/bin/env bash
# Compila la aplicación, crea la base de datos desde el esquema si falta y sirve src/ en 127.0.0.1:$PUERTO
# con fastcgi-mono-server4 detrás de nginx (jQuery de libjs-jquery en /javascript/).
set -euo pipefail
raiz=$(cd "$(dirname "$0")" && pwd)
PUERTO=${PUERTO:-8080}
FASTCGI=${FASTCGI:-9069}
run="$raiz/run"
mkdir -p "$run"

dotnet build "$raiz/src/App.vbproj" -nologo -v q
[ -f "$raiz/src/App_Data/ubs.db" ] || sqlite3 "$raiz/src/App_Data/ubs.db" < "$raiz/src/App_Data/esquema.sql"

# Para un arranque anterior
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
[ -f "$run/mono.pid" ] && kill "$(cat "$run/mono.pid")" 2>/dev/null || true
sleep 1

MONO_TRACE_LISTENER=Console.Error nohup fastcgi-mono-server4 /applications=/:"$raiz/src" /socket=tcp:127.0.0.1:$FASTCGI \
    > "$run/mono.log" 2>&1 &
echo $! > "$run/mono.pid"

cat > "$run/nginx.conf" <<CONF
user $(id -un);
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/cuerpos;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:$PUERTO;
        root $raiz/src;
        location /javascript/ { alias /usr/share/javascript/; }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FASTCGI;
        }
    }
}
CONF
nginx -e "$run/nginx.log" -c "$run/nginx.conf"

for i in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:$PUERTO/ws_GenerarDocumentosUBs.aspx?idAgenda=" && break
    sleep 1
done
echo "Sitio en http://127.0.0.1:$PUERTO/ws_GenerarDocumentosUBs.aspx?idAgenda=N"
