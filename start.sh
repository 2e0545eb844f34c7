#!/usr/bin/env bash
# Starts the site at http://127.0.0.1:$CASH_PORT/default.aspx on Debian's fastcgi-mono-server4
# behind nginx; Ctrl-C stops both. It supplies what the server program keeps on Windows: the
# registry values, through MONO_REGISTRY_PATH, and the database, made empty from src/cashdb.sql
# when the data folder has none.
# Settings: CASH_PORT (8080), CASH_DATA, the data folder (data/), CASH_LANGID (2), CASH_LOCALE (hr).
set -eu
top=$(cd "$(dirname "$0")" && pwd)
port=${CASH_PORT:-8080}
data=${CASH_DATA:-$top/data}
mkdir -p "$data"
data=$(cd "$data" && pwd)
run=$top/run/$port
reg=$run/registry/LocalMachine/software/da-kom/cash

[ -f "$top/src/bin/CashInet.dll" ] || dotnet build "$top/src/CashInet.vbproj"
rm -rf "$run"
mkdir -p "$reg/paths" "$run/logs" "$run/tmp"
printf '<values><value name="LangID" type="string">%s</value><value name="TypeID" type="string">2</value></values>\n' \
    "${CASH_LANGID:-2}" > "$reg/values.xml"
printf '<values><value name="Locale" type="string">%s</value><value name="ProgramData" type="string">%s</value></values>\n' \
    "${CASH_LOCALE:-hr}" "$data" > "$reg/paths/values.xml"
[ -f "$data/cashdb.cdb" ] || sqlite3 "$data/cashdb.cdb" < "$top/src/cashdb.sql"

cat > "$run/nginx.conf" <<CONF
daemon off;
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/logs/error.log;
events {}
http {
    access_log $run/logs/access.log;
    client_body_temp_path $run/tmp/body;
    fastcgi_temp_path $run/tmp/fastcgi;
    proxy_temp_path $run/tmp/proxy;
    uwsgi_temp_path $run/tmp/uwsgi;
    scgi_temp_path $run/tmp/scgi;
    server {
        listen 127.0.0.1:$port;
        root $top/src;
        location / {
            fastcgi_pass unix:$run/fastcgi.sock;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF

pids=()
stop() {
    trap - INT TERM EXIT
    kill "${pids[@]}" 2>/dev/null || true
    wait 2>/dev/null || true
}
trap stop INT TERM EXIT
MONO_REGISTRY_PATH=$run/registry MONO_IOMAP=all fastcgi-mono-server4 \
    /applications=/:"$top/src" /socket=unix:"$run/fastcgi.sock" /logfile="$run/logs/fastcgi.log" &
pids+=($!)
nginx -c "$run/nginx.conf" 2>>"$run/logs/error.log" &
pids+=($!)
echo "CashInet: http://127.0.0.1:$port/default.aspx (Ctrl-C stops)"
wait -n
