#!/bin/bash
# Starts the example site on http://127.0.0.1:$PORT/ (8080 unless set): builds the library with
# the PDFBox stand-in from stubs/ into example/bin, then serves the site with Debian's
# fastcgi-mono-server4 behind nginx, both bound to 127.0.0.1. Ctrl-C stops them.
# An optional argument names another copy of the site folder to serve (the tests use one).
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
HERE=$(cd "${1:-$ROOT/example}" && pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1000))}
RUN=${RUN_DIR:-/tmp/brivora-example-$PORT}

dotnet build "$ROOT/src/BrivoRaNET.vbproj" -c Release -o "$HERE/bin" -nologo -v quiet
mkdir -p "$HERE/App_Data" "$RUN"
cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log $RUN/access.log;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    server_name 127.0.0.1 localhost;
    root $HERE;
    index Default.aspx;
    location ~ ^/(App_Data|bin)/ { deny all; }
    location ~ \.aspx\$ {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      fastcgi_buffering off;
    }
  }
}
CONF

trap 'kill $(jobs -p) 2>/dev/null' EXIT INT TERM
# A site set to the SQL store (outside a comment) gets the SQL Server stand-in from stubs/ on
# 127.0.0.1:$SQL_PORT, the port its connection string names.
if perl -0777 -pe 's/<!--.*?-->//gs' "$HERE/Web.config" | grep -q '"SiteSearch_DataRepositoryProvider" value="Sql"'; then
  SQL_PORT=${SQL_PORT:-14330}
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -c Release -o "$RUN/sqlserver" -nologo -v quiet
  mono "$RUN/sqlserver/SqlServerStandIn.exe" $SQL_PORT "$HERE/App_Data/standin.db" "$ROOT/src/Data/SqlSchema.sql" > "$RUN/sqlserver.log" 2>&1 &
fi
fastcgi-mono-server4 /applications=/:"$HERE" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/mono.log" 2>&1 &
nginx -c "$RUN/nginx.conf" -p "$RUN" &
echo "Example site: http://127.0.0.1:$PORT/Search.aspx"
wait
