#!/usr/bin/env bash
# Builds the site, starts its PostgreSQL database (schema.sql on first start) and serves the page
# with fastcgi-mono-server4 behind nginx on 127.0.0.1. `bash start.sh stop` stops all three.
# Settings: TV_PORT (8080), TV_PGPORT (5433), TV_FCGIPORT (9000), TV_RUN (.run: data, logs, site).
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${TV_RUN:-$ROOT/.run}
PORT=${TV_PORT:-8080}
PGPORT=${TV_PGPORT:-5433}
FCGIPORT=${TV_FCGIPORT:-9000}
PGBIN=$(pg_config --bindir)
AS_PG=()
[ "$(id -u)" = 0 ] && AS_PG=(runuser -u postgres --)

stop() {
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
    [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
    [ -f "$RUN/pg/data/postmaster.pid" ] && "${AS_PG[@]}" "$PGBIN/pg_ctl" -D "$RUN/pg/data" -m fast stop >/dev/null || true
    rm -f "$RUN/nginx.pid" "$RUN/fastcgi.pid"
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
stop

mkdir -p "$RUN/nginx" "$RUN/pg"
dotnet build "$ROOT/src/App.vbproj" -nologo -v q
[ -d "$ROOT/node_modules/jquery-ui" ] || (cd "$ROOT" && npm install --no-audit --no-fund)

# The site: the page, its settings pointed at this run's database and log folder, and its scripts.
SITE=$RUN/site
rm -rf "$SITE" && mkdir -p "$SITE/lib" "$SITE/stubs"
cp -r "$ROOT/src/TVFullScreen.aspx" "$ROOT/src/bin" "$ROOT/src/img" "$SITE/"
sed -e "s/Port=5433/Port=$PGPORT/" -e "s#\"~/Logs\"#\"$RUN/logs\"#" "$ROOT/src/Web.config" > "$SITE/Web.config"
cp "$ROOT/node_modules/jquery/dist/jquery.min.js" "$ROOT/node_modules/jquery-ui/dist/jquery-ui.min.js" "$SITE/lib/"
cp "$ROOT/stubs/jquery.newsTicker.js" "$SITE/stubs/"

# The database.
if [ ! -d "$RUN/pg/data" ]; then
    [ "$(id -u)" = 0 ] && chown postgres "$RUN/pg"
    "${AS_PG[@]}" "$PGBIN/initdb" -D "$RUN/pg/data" -U postgres --auth=trust >/dev/null
fi
"${AS_PG[@]}" "$PGBIN/pg_ctl" -D "$RUN/pg/data" -l "$RUN/pg/postgres.log" -w \
    -o "-p $PGPORT -k $RUN/pg -c listen_addresses=127.0.0.1" start >/dev/null
PSQL=(psql -h 127.0.0.1 -p "$PGPORT" -U postgres -v ON_ERROR_STOP=1 -q)
if [ -z "$("${PSQL[@]}" -tAc "SELECT 1 FROM pg_database WHERE datname = 'tvdisplay'")" ]; then
    "${PSQL[@]}" -c "CREATE DATABASE tvdisplay"
    "${PSQL[@]}" -d tvdisplay -f "$ROOT/src/schema.sql"
fi

# The web server.
nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:"$FCGIPORT" \
    > "$RUN/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$RUN/fastcgi.pid"
cat > "$RUN/nginx.conf" <<EOF
daemon on;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/nginx/body;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$PORT;
        root $SITE;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGIPORT;
        }
    }
}
EOF
nginx -c "$RUN/nginx.conf" -p "$RUN/nginx"
URL="http://127.0.0.1:$PORT/TVFullScreen.aspx"
for _ in $(seq 1 120); do
    curl -sf -o /dev/null "$URL" && break
    sleep 1
done
echo "The display is served at $URL?Slno=1&type=OP"
