#!/bin/bash
# Starts what the program needs on this machine: MariaDB (loading database/bxcms.sql when the bxcms
# database is missing) and the sites behind nginx + fastcgi-mono-server4 (they stand in for IIS):
#   admin site                                        http://127.0.0.1:8080/ (svcms at /cms.svc)
#   preview content service (isDeploy=0, isLocalDB=1)  http://127.0.0.1:8081/
#   production content service (isDeploy=1, isLocalDB=0, asks svcms)  http://127.0.0.1:8082/
#   example customer site on the preview service     http://127.0.0.1:8083/
#   example customer site on the production service  http://127.0.0.1:8084/
# BXCMS_PORT moves all ports, BXCMS_RUN the run folder (no upper-case letters in its path).
# Builds first when the build is missing. ./stop.sh ends what this started.
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=${BXCMS_RUN:-/tmp/bxcms}
PORT=${BXCMS_PORT:-8080}
export MONO_IOMAP=all

[ -f BXCMS/bin/BXCMS.dll ] && [ -f examples/customer/bin/Customer.dll ] || ./build.sh

if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
mysql -e "use bxcms" 2>/dev/null || mysql < database/bxcms.sql

mkdir -p "$RUN"
[ -f "$RUN/nginx.pid" ] && "$ROOT/stop.sh"

# site NAME PORT CONFIG [ISDEPLOY ISLOCALDB]: lays out the web application with CONFIG as its
# web.config (the admin site, or with ISDEPLOY a content service) and serves it with
# fastcgi-mono-server4 on PORT+1000.
site() {
  local dir="$RUN/$1"
  mkdir -p "$dir/bin" "$dir/Controls" "$dir/cms" "$dir/BXCMS_ContentFolder" "$dir/IMAGESTORE"
  cp -r BXCMS/bin/. "$dir/bin/"
  if [ -n "$4" ]; then
    cp BXCMS/service/default.aspx "$dir/"
  else
    cp BXCMS/*.aspx BXCMS/*.Master BXCMS/*.asax svcms/*.svc "$dir/"
    cp BXCMS/Controls/*.ascx WebSite/*.ascx "$dir/Controls/"
  fi
  cp BXCMS/cms/*.aspx "$dir/cms/"
  ln -sfn BXCMS_ContentFolder "$dir/bxcms_contentfolder"
  sed -e "s#@ADMIN@#http://127.0.0.1:$PORT/#g" -e "s#@ISDEPLOY@#$4#g" -e "s#@ISLOCALDB@#$5#g" "config/$3" > "$dir/web.config"
  serve "$1" "$2"
}

# example NAME PORT SERVICEPORT: the example customer site, on the content service at SERVICEPORT.
example() {
  local dir="$RUN/$1"
  mkdir -p "$dir/bin"
  cp -r examples/customer/bin/. "$dir/bin/"
  cp examples/customer/*.aspx "$dir/"
  sed "s#http://127.0.0.1:8081/#http://127.0.0.1:$3/#" examples/customer/web.config > "$dir/web.config"
  serve "$1" "$2"
}

# serve NAME PORT: fastcgi-mono-server4 for the folder NAME on PORT+1000, nginx on PORT.
serve() {
  local dir="$RUN/$1"
  fastcgi-mono-server4 --applications=/:"$dir" --socket=tcp:127.0.0.1:$(($2 + 1000)) > "$RUN/$1.log" 2>&1 &
  echo $! > "$RUN/$1.pid"
  SERVERS="$SERVERS
  server { listen 127.0.0.1:$2; root $dir; index default.aspx;
    location / { fastcgi_pass 127.0.0.1:$(($2 + 1000)); include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO \"\"; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; } }"
}

SERVERS=""
site admin $PORT admin.web.config
site preview $((PORT + 1)) service.web.config 0 1
site production $((PORT + 2)) service.web.config 1 0
example customer-preview $((PORT + 3)) $((PORT + 1))
example customer-production $((PORT + 4)) $((PORT + 2))

cat > "$RUN/nginx.conf" <<NGINX
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  access_log off;
  client_max_body_size 50m;
  client_body_temp_path $RUN/tmp-body; fastcgi_temp_path $RUN/tmp-fastcgi;
  proxy_temp_path $RUN/tmp-proxy; uwsgi_temp_path $RUN/tmp-uwsgi; scgi_temp_path $RUN/tmp-scgi;
  $SERVERS
}
NGINX
nginx -c "$RUN/nginx.conf" -p "$RUN"

# The first request of each site compiles its markup; wait until the admin site answers.
for i in $(seq 1 90); do
  if curl -sf -o /dev/null -m 60 "http://127.0.0.1:$PORT/login.aspx"; then break; fi
  sleep 2
done
for p in 1 2 3 4; do curl -s -o /dev/null -m 120 "http://127.0.0.1:$((PORT + p))/" || true; done
echo "admin site: http://127.0.0.1:$PORT/ (services :$((PORT + 1)) :$((PORT + 2)), example sites :$((PORT + 3)) :$((PORT + 4)))"
