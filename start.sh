#!/bin/bash
# Builds the module, starts the SQL Server stand-in and the site (nginx + fastcgi-mono-server4) as this
# user's own processes, and prints the URL.   ./start.sh [port]      ./start.sh stop
# Settings: PORT (site, default 8080), DB_PORT (SQL Server stand-in, the port of src/Web.config: 14330),
# RUN (run folder, default ./run), DB (stand-in's SQLite file, default $RUN/cash.db; ":memory:" for memory).
# FCGI_PORT (FastCGI server, default the site port + 1).
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=${RUN:-$ROOT/run}
PORT=${1:-${PORT:-8080}}
DB_PORT=${DB_PORT:-$(sed -n 's/.*Data Source=127\.0\.0\.1,\([0-9]*\).*/\1/p' src/Web.config | head -1)}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1))}
export MONO_IOMAP=all

stop() {
  for p in nginx fastcgi sqlserver; do
    if [ -f "$RUN/$p.pid" ]; then kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; rm -f "$RUN/$p.pid"; fi
  done
}
if [ "$1" = stop ]; then stop; echo stopped; exit 0; fi
stop
mkdir -p "$RUN/tmp" "$RUN/bin"

dotnet build src/UICashWeb.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -o "$RUN/sqlserver"

# SQL Server stand-in; it loads the schema into a new database, and keeps an existing one
DB=${DB:-$RUN/cash.db}
dotnet "$RUN/sqlserver/SqlServer.dll" --port "$DB_PORT" --db "$DB" --script db/cash.sql >"$RUN/sqlserver.log" 2>&1 &
echo $! >"$RUN/sqlserver.pid"
for i in $(seq 1 30); do grep -q listening "$RUN/sqlserver.log" && break; sleep 1; done

# vbnc: Mono's ASP.NET compiles the pages with a program of that name; hand it to Roslyn's vbc.exe from NuGet
VBC=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/microsoft.net.compilers.toolset/4.14.0/tasks/net472/vbc.exe)
printf '#!/bin/sh\nexec mono %s "$@"\n' "$VBC" >"$RUN/bin/vbnc"
chmod +x "$RUN/bin/vbnc"

PATH="$RUN/bin:$PATH" fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
  >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"

cat >"$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/tmp/body; fastcgi_temp_path $RUN/tmp/fastcgi; proxy_temp_path $RUN/tmp/proxy;
  uwsgi_temp_path $RUN/tmp/uwsgi; scgi_temp_path $RUN/tmp/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf" -p "$RUN"

for i in $(seq 1 60); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/Portal/Login.ashx" && break; sleep 1
done
echo "Site: http://127.0.0.1:$PORT/Portal/Login.ashx   (stop: ./start.sh stop)"
