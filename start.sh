#!/usr/bin/env bash
# Builds the site and serves it in the foreground on http://127.0.0.1:$PORT/ (default 8080):
# PostgreSQL (a cluster of its own in the working folder, socket only), the SQL Server stand-in
# (stubs/SqlServer, port from web.config's connection string), fastcgi-mono-server4 behind nginx.
# Ctrl-C stops all it started.
# Settings: PORT (site), FCGI_PORT (mono's FastCGI socket), RUN_DIR (working folder, default ./run).
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9010}
RUN_DIR=${RUN_DIR:-$ROOT/run}
SITE=$ROOT/src

dotnet build "$SITE/App.vbproj" -nologo -v:q
dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v:q
SQL_PORT=$(sed -n 's/.*Data Source=[^,]*,\([0-9]*\);.*/\1/p' "$SITE/web.config")

# The working folder holds the paths the code names (C:\TALVITRALog, c:\wgrlog) under MONO_IOMAP.
mkdir -p "$RUN_DIR/C:/TALVITRALog" "$RUN_DIR/C:/wgrlog" "$RUN_DIR/nginx"
# Admin writes its landing page to "c:\\wgrlog\\default.aspx" (doubled backslashes, which Windows
# reads as one). Mono does not map that name; with a "c:" folder present it opens the name as it
# stands, so that name is made a link to C:/wgrlog/default.aspx.
[ -e "$RUN_DIR/c:" ] || ln -s "C:" "$RUN_DIR/c:"
[ -L "$RUN_DIR/c:\\\\wgrlog\\\\default.aspx" ] || ln -s "C:/wgrlog/default.aspx" "$RUN_DIR/c:\\\\wgrlog\\\\default.aspx"

pids=()
stop() { trap - INT TERM EXIT; for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap stop INT TERM EXIT

# PostgreSQL runs as its own user, in a cluster kept in the working folder.
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
PGDIR=$RUN_DIR/postgres
mkdir -p "$PGDIR"
chown postgres "$PGDIR"
[ -f "$PGDIR/data/PG_VERSION" ] || runuser -u postgres -- "$PGBIN/initdb" -D "$PGDIR/data" -A trust -U postgres >/dev/null
runuser -u postgres -- "$PGBIN/postgres" -D "$PGDIR/data" -c listen_addresses= -c unix_socket_directories="$PGDIR" -c fsync=off > "$PGDIR/postgres.log" 2>&1 &
pids+=($!)
until runuser -u postgres -- "$PGBIN/pg_isready" -q -h "$PGDIR"; do sleep 0.5; done

"$ROOT/stubs/SqlServer/bin/SqlServer" --port "$SQL_PORT" --postgres "Host=$PGDIR;Username=postgres" \
  --database TALVITRAData --schema "$SITE/App_Data/TALVITRAData.sql" > "$RUN_DIR/sqlserver.log" 2>&1 &
pids+=($!)
until (exec 3<>"/dev/tcp/127.0.0.1/$SQL_PORT") 2>/dev/null; do
  kill -0 "${pids[-1]}" 2>/dev/null || { cat "$RUN_DIR/sqlserver.log"; exit 1; }
  sleep 0.5
done

cat > "$RUN_DIR/nginx/nginx.conf" <<CONF
worker_processes 1;
pid $RUN_DIR/nginx/nginx.pid;
error_log $RUN_DIR/nginx/error.log;
events { worker_connections 64; }
http {
  access_log $RUN_DIR/nginx/access.log;
  # A postback carries the page's view state; take what ASP.NET takes (maxRequestLength, 4 MB).
  client_max_body_size 4m;
  client_body_temp_path $RUN_DIR/nginx/body;
  fastcgi_temp_path $RUN_DIR/nginx/fastcgi;
  proxy_temp_path $RUN_DIR/nginx/proxy;
  uwsgi_temp_path $RUN_DIR/nginx/uwsgi;
  scgi_temp_path $RUN_DIR/nginx/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_read_timeout 300;
    }
  }
}
CONF

(cd "$RUN_DIR" && MONO_IOMAP=all MONO_REGISTRY_PATH="$SITE/App_Data/Registry" \
  MONO_EVENTLOG_TYPE="local:$RUN_DIR/eventlog" \
  exec fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI_PORT) &
pids+=($!)
nginx -c "$RUN_DIR/nginx/nginx.conf" -g 'daemon off;' &
pids+=($!)
echo "Serving http://127.0.0.1:$PORT/ (Ctrl-C stops)"
wait -n "${pids[@]}"
