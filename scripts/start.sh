#!/usr/bin/env bash
# Builds, prepares MariaDB and the data folder, and serves the site on 127.0.0.1:$PORT
# (fastcgi-mono-server4 behind nginx). PORT (default 8080) and DB_NAME (default autoprov) may be set,
# so that more than one instance can run side by side; SITE_BIN names another folder of built
# assemblies. Stop it with scripts/stop.sh.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
PORT=${PORT:-8080}
DB_NAME=${DB_NAME:-autoprov}
RUN=$ROOT/run/$PORT
[ -n "$NO_BUILD" ] || (cd "$ROOT" && dotnet build Autoprov.sln -nologo -v:q)
DB_NAME=$DB_NAME bash "$ROOT/scripts/db.sh"
bash "$ROOT/scripts/stop.sh" "$PORT" 2>/dev/null || true

# The code names C:/NinjaAutoprovAppData/...: relative to the server's working folder here.
DATA="$RUN/C:/NinjaAutoprovAppData"
mkdir -p "$DATA/logs" "$DATA/Setups" "$RUN/www/bin"
for f in "$ROOT"/data/NinjaAutoprovAppData/*; do [ -e "$DATA/$(basename "$f")" ] || cp -r "$f" "$DATA/"; done
sed -i "s/Database=[^;]*;/Database=$DB_NAME;/" "$DATA/config.ini"
cp -r "$ROOT"/site/. "$RUN/www/"
cp /usr/share/javascript/jquery/jquery.min.js "$RUN/www/js/jquery.js"   # Debian's libjs-jquery
mkdir -p "$RUN/www/licensing/devWELBEVIO/bootstrap"   # Debian's libjs-bootstrap4
cp /usr/share/javascript/bootstrap4/js/bootstrap.min.js /usr/share/javascript/bootstrap4/css/bootstrap.css "$RUN/www/licensing/devWELBEVIO/bootstrap/"
cp "${SITE_BIN:-$ROOT/001_ASP/src/bin/Debug/net48}"/*.dll "$RUN/www/bin/"
# The licence screen (part 003) builds into the folder of the same layout with 003_part for 001_ASP.
cp "$(echo "${SITE_BIN:-$ROOT/001_ASP/src/bin/Debug/net48}" | sed 's/001_ASP/003_part/')"/AutoprovLicenseForm.dll "$RUN/www/bin/"

cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/tmp;
  fastcgi_temp_path $RUN/tmp;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      fastcgi_pass 127.0.0.1:$((PORT + 1000));
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
    root $RUN/www;
  }
}
CONF
mkdir -p "$RUN/tmp"
cd "$RUN"
nohup fastcgi-mono-server4 /applications=/:"$RUN/www" /socket=tcp:127.0.0.1:$((PORT + 1000)) > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf" -p "$RUN"
for i in $(seq 1 60); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/services.aspx?Timestamp" && break
  sleep 1
done
echo "serving on http://127.0.0.1:$PORT/"
