#!/usr/bin/env bash
# Starts the example site on this machine: builds it, creates App_Data/fenterio.db from the shipped schema and
# the sample form when it is missing, then runs Mono's FastCGI server, nginx and a mail receiver, all on
# 127.0.0.1, until Ctrl-C, which stops all three. Ports: HTTP_PORT, FASTCGI_PORT; the mail port is web.config's.
set -euo pipefail
HTTP_PORT=${HTTP_PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
SMTP_PORT=$(sed -n 's/.*<network host="127.0.0.1" port="\([0-9]*\)".*/\1/p' "$(dirname "$0")/web.config")
cd "$(dirname "$0")"
SITE=$PWD
dotnet build Site.vbproj
mkdir -p App_Data upload images run/tmp
# The RTF reports read their templates from app_data/, which is App_Data on a case-insensitive file system.
ln -sfn App_Data app_data
[ -f App_Data/fenterio.db ] || cat ../src/FenteRio.schema.sql App_Data/sample.sql | sqlite3 App_Data/fenterio.db
cat > run/nginx.conf <<CONF
daemon off;
pid $SITE/run/nginx.pid;
error_log $SITE/run/nginx-error.log;
events {}
http {
  access_log $SITE/run/nginx-access.log;
  client_body_temp_path $SITE/run/tmp/body;
  proxy_temp_path $SITE/run/tmp/proxy;
  fastcgi_temp_path $SITE/run/tmp/fastcgi;
  uwsgi_temp_path $SITE/run/tmp/uwsgi;
  scgi_temp_path $SITE/run/tmp/scgi;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $SITE;
    location / {
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT INT TERM
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:"$FASTCGI_PORT" & pids+=($!)
nginx -c "$SITE/run/nginx.conf" -p "$SITE/run" & pids+=($!)
python3 -m smtpd -n -c DebuggingServer 127.0.0.1:"$SMTP_PORT" & pids+=($!)
echo "FenteRio example site: http://127.0.0.1:$HTTP_PORT/FormManager.aspx?webformid=1 (Ctrl-C stops it)"
wait
