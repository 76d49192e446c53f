#!/usr/bin/env bash
# Starts the back end here: the SQL Server stand-in with its Kerberos realm, the FTP server, then
# fastcgi-mono-server4 (the site and the SMS stand-in) behind nginx on 127.0.0.1:8080; nginx also
# serves the FTP server's files on 127.0.0.1:80 under /parsikdesk/, the upload host's HTTP address.
set -e
cd "$(dirname "$0")"
root=$PWD run=$PWD/.run
mkdir -p "$run"
dotnet build Backend.sln -nologo -v q
if [ -f stubs/sqlserver/start.sh ]; then bash stubs/sqlserver/start.sh; fi
if [ -f stubs/ftp/start.sh ]; then bash stubs/ftp/start.sh; fi
if [ -f "$run/env.sh" ]; then . "$run/env.sh"; fi
apps="/:$root/Test4"
if [ -d stubs/sms/bin ]; then apps="$apps,/sms:$root/stubs/sms"; fi
export MONO_IOMAP=all
setsid fastcgi-mono-server4 /applications="$apps" /socket=tcp:127.0.0.1:9001 >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
mkdir -p "$run/nginx"
cat >"$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/nginx;
  client_max_body_size 64m;
  server {
    listen 127.0.0.1:8080;
    root $root/Test4;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9001;
    }
  }
  server {
    listen 127.0.0.1:80;
    location /parsikdesk/ { alias $run/ftp/; }
  }
}
CONF
nginx -c "$run/nginx.conf"
for i in $(seq 1 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/fenleraservice.asmx && break
  sleep 2
done
curl -sf -o /dev/null http://127.0.0.1:8080/fenleraservice.asmx || { cat "$run/fastcgi.log"; exit 1; }
echo "Back end: http://127.0.0.1:8080/fenleraservice.asmx"
