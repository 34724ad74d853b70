#!/usr/bin/env bash
# Builds the site and serves it on 127.0.0.1:PORT (default 8080): fastcgi-mono-server4 behind nginx.
# Makes App_Data/SelfDestruct.db from the schema when it is missing. Ctrl-C stops all it started.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
run=$root/.run/$port
site=$root/src
mkdir -p "$run" "$root/.run/locale" "$site/App_Data" "$site/logs"

# Mono takes Encoding.Default from the locale: ISO-8859-1 gives code page 1252, as on Windows.
[ -d "$root/.run/locale/en_US.ISO-8859-1" ] || localedef -i en_US -f ISO-8859-1 "$root/.run/locale/en_US.ISO-8859-1"
export MONO_IOMAP=all PATH=$root/stubs:$PATH

[ -f "$site/App_Data/SelfDestruct.db" ] || sqlite3 "$site/App_Data/SelfDestruct.db" < "$site/App_Data/SelfDestruct.sql"
dotnet build "$site/PasswordstateSelfDestruct.vbproj" -nologo -v q

fcgi=$((port + 1))
while (exec 3<>"/dev/tcp/127.0.0.1/$fcgi") 2>/dev/null; do fcgi=$((fcgi + 1)); done

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    proxy_temp_path $run/proxy;
    uwsgi_temp_path $run/uwsgi;
    scgi_temp_path $run/scgi;
    server {
        listen 127.0.0.1:$port;
        root $site;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$fcgi;
        }
    }
}
CONF

pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 0' INT TERM
(cd "$site" && exec env LOCPATH="$root/.run/locale" LC_ALL=en_US.ISO-8859-1 LD_LIBRARY_PATH="$site/bin" fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fcgi) &
pids+=($!)
nginx -c "$run/nginx.conf" -p "$run" &
pids+=($!)
echo "Serving http://127.0.0.1:$port/"
wait
