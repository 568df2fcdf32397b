#!/usr/bin/env bash
# Builds the site and serves it on 127.0.0.1 with fresh start data (nginx in front of Mono's FastCGI server), then prints the sample bill's address.
# Usage: ./start.sh [port]   (8080 when not given). SITE_ROOT=<folder> serves a copy of src/ instead; SKIP_BUILD=1 leaves out the build.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
site=$(cd "${SITE_ROOT:-$here/src}" && pwd)
if [ -z "${SKIP_BUILD:-}" ]; then
    (cd "$here/src" && npm install --no-audit --no-fund --silent && dotnet build App.vbproj -nologo -v q)
fi
rm -f "$site/App_Data/lab.db"
cat "$site/App_Data/schema.sql" "$site/App_Data/seed.sql" | sqlite3 "$site/App_Data/lab.db"
run=$(mktemp -d)
mkdir -p "$run/temp"
chmod 755 "$run"  # nginx's workers write request bodies under it
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    include /etc/nginx/mime.types;
    access_log off;
    client_body_temp_path $run/temp/body;
    fastcgi_temp_path $run/temp/fastcgi;
    proxy_temp_path $run/temp/proxy;
    uwsgi_temp_path $run/temp/uwsgi;
    scgi_temp_path $run/temp/scgi;
    server {
        listen 127.0.0.1:$port;
        root $site;
        location ~ \.(js|css|png)\$ { }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$((port + 1));
        }
    }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
PATH="$here/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) > "$run/fastcgi.log" 2>&1 &
nginx -e "$run/error.log" -c "$run/nginx.conf" &
url="http://127.0.0.1:$port/LabResult/SampleCollectionInterface.aspx?BillNo=OPB1001&Bsno=1001&Pt_No=P0001&IPOP=O"
for _ in $(seq 120); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
echo "$url"
wait
