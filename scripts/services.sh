#!/usr/bin/env bash
# Starts and stops what the program needs on this machine: PostgreSQL (a cluster in .run/),
# the SQL Server stand-in (stubs/SqlServer) and the site (fastcgi-mono-server4 behind nginx).
# Sourced by scripts/start.sh and scripts/test.sh. Ports may be overridden from the environment.
set -e
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
RUN="${RUN:-$ROOT/.run}"
PGBIN="${PGBIN:-$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)}"
PG_PORT="${PG_PORT:-55432}"
TDS_PORT="${TDS_PORT:-51433}"
FCGI_PORT="${FCGI_PORT:-9010}"
WEB_PORT="${WEB_PORT:-8088}"
export MONO_IOMAP=all
AS_PG=""
[ "$(id -u)" = 0 ] && AS_PG="runuser -u postgres --"

build_all() {
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
  dotnet build "$ROOT/src/FacAssetMgmt2.vbproj" -nologo -v q
}

start_pg() {
  mkdir -p "$RUN"
  rm -rf "$RUN/pg"; mkdir -p "$RUN/pg"
  [ -n "$AS_PG" ] && chown postgres "$RUN/pg"
  $AS_PG "$PGBIN/initdb" -D "$RUN/pg/data" -U postgres -A trust -E UTF8 --locale=C.UTF-8 >"$RUN/pg/initdb.log"
  $AS_PG "$PGBIN/pg_ctl" -D "$RUN/pg/data" -l "$RUN/pg/server.log" -w \
    -o "-p $PG_PORT -k $RUN/pg -c listen_addresses=127.0.0.1 -c DateStyle=ISO,DMY -c TimeZone=UTC" start >/dev/null
  psql -h 127.0.0.1 -p "$PG_PORT" -U postgres -q -c "CREATE DATABASE facassetmgmt" postgres
}

load_db() {
  local f
  for f in "$ROOT/stubs/SqlServer/tsql.sql" "$ROOT"/db/*.sql; do
    psql -h 127.0.0.1 -p "$PG_PORT" -U postgres -d facassetmgmt -q -v ON_ERROR_STOP=1 -f "$f" >/dev/null
  done
}

start_tds() {
  PG_PORT="$PG_PORT" TDS_PORT="$TDS_PORT" nohup dotnet "$ROOT/stubs/SqlServer/bin/SqlServer.dll" \
    >"$RUN/sqlserver.log" 2>&1 &
  echo $! >"$RUN/sqlserver.pid"
  for _ in $(seq 50); do (echo >/dev/tcp/127.0.0.1/"$TDS_PORT") 2>/dev/null && return 0; sleep 0.2; done
  echo "SQL Server stand-in did not start; see .run/sqlserver.log" >&2; return 1
}

# The site is served from $RUN/site: src/'s entries linked in, and src/web.config with the SQL Server
# stand-in's port and this run's mail folder, so a copy started on other ports keeps to its own database.
start_site() {
  mkdir -p "$RUN/nginx" "$RUN/mail"
  rm -rf "$RUN/site"; mkdir -p "$RUN/site"
  local f
  for f in "$ROOT"/src/*; do [ "${f##*/}" = web.config ] || ln -s "$f" "$RUN/site/"; done
  sed -e "s/127\.0\.0\.1,[0-9]*/127.0.0.1,$TDS_PORT/" -e "s|pickupDirectoryLocation=\"[^\"]*\"|pickupDirectoryLocation=\"$RUN/mail\"|" \
    "$ROOT/src/web.config" >"$RUN/site/web.config"
  cat >"$RUN/nginx/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  server {
    listen 127.0.0.1:$WEB_PORT;
    location / {
      root $RUN/site;
      index Main.aspx;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
  nohup fastcgi-mono-server4 /applications=/:"$RUN/site" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
    >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
  nohup nginx -c "$RUN/nginx/nginx.conf" >"$RUN/nginx/out.log" 2>&1 &
  echo $! >"$RUN/nginx.pid"
  for _ in $(seq 50); do (echo >/dev/tcp/127.0.0.1/"$WEB_PORT") 2>/dev/null && return 0; sleep 0.2; done
  echo "nginx did not start; see .run/nginx" >&2; return 1
}

stop_all() {
  local p
  for p in nginx fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
    rm -f "$RUN/$p.pid"
  done
  [ -d "$RUN/pg/data" ] && $AS_PG "$PGBIN/pg_ctl" -D "$RUN/pg/data" -m fast stop >/dev/null 2>&1 || true
}
