#!/usr/bin/env bash
# Builds and starts the whole site on this machine: the SQL Server stand-in (stubs/SqlServer),
# the Mono FastCGI server with src/ as the web root, and nginx in front, all on 127.0.0.1.
# Prints the URL when the site answers. `./start.sh --fresh` starts on a new database;
# `./start.sh --stop` stops everything.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=/tmp/ifm                      # Web.config (LogPath) and the schema's TempDir name this folder
WEB_PORT=${WEB_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
SQL_PORT=14330                    # Web.config's BizSense connection string names this port

stop() {
  for p in sqlserver fastcgi; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
    rm -f "$RUN/$p.pid"
  done
  [ -f "$RUN/nginx/nginx.pid" ] && kill "$(cat "$RUN/nginx/nginx.pid")" 2>/dev/null || true
  sleep 1
}
[ "${1:-}" = "--stop" ] && { stop; exit 0; }

# Debian packages the site needs: Mono's FastCGI server, page compiler, nginx.
need=""
command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
command -v mcs >/dev/null || need="$need mono-mcs"
command -v nginx >/dev/null || need="$need nginx-light"
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

stop
mkdir -p "$RUN"/{logs,temp,files,nginx,sqlserver}
[ "${1:-}" = "--fresh" ] && rm -f "$RUN"/ifm.db*

dotnet build -nologo -v q src/iFileManager.vbproj >"$RUN/logs/build.log" 2>&1 || { cat "$RUN/logs/build.log"; exit 1; }
dotnet build -nologo -v q stubs/SqlServer/SqlServer.vbproj -o "$RUN/sqlserver" >>"$RUN/logs/build.log" 2>&1 || { cat "$RUN/logs/build.log"; exit 1; }

dotnet "$RUN/sqlserver/SqlServer.dll" --port $SQL_PORT --db "$RUN/ifm.db" --schema "$ROOT/src/App_Data/schema.sql" \
  >"$RUN/logs/sqlserver.log" 2>&1 &
echo $! >"$RUN/sqlserver.pid"
for i in $(seq 1 60); do grep -q listening "$RUN/logs/sqlserver.log" && break; sleep 0.5; done

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
  >"$RUN/logs/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"

cat >"$RUN/nginx/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/logs/nginx_error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log $RUN/logs/nginx_access.log;
  client_max_body_size 100m;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $ROOT/src;
    location = / { return 302 /FMHome.aspx; }
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nginx -c "$RUN/nginx/nginx.conf"

for i in $(seq 1 120); do
  code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$WEB_PORT/FMHome.aspx" || true)
  [ "$code" = "401" ] || [ "$code" = "200" ] && break
  sleep 1
done
echo "File manager: http://127.0.0.1:$WEB_PORT/FMHome.aspx (sign in as admin, jdoe or guest; any password)"
