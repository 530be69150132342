#!/usr/bin/env bash
# Builds and starts the program: PostgreSQL, the SQL Server stand-in and the site; Ctrl-C stops them all.
source "$(dirname "$0")/services.sh"
build_all
stop_all
trap stop_all EXIT INT TERM
start_pg
load_db
start_tds
start_site
echo "FacAssetMgmt2 runs at http://127.0.0.1:$WEB_PORT/FacAssetMgmt/Main.aspx (add ?login=requester to sign in as the requester)"
wait "$(cat "$RUN/nginx.pid")"
