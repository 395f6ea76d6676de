#!/bin/bash
# The web host shared by all web parts: one fastcgi-mono-server4 serving every application named in
# scripts/webapps.txt, behind nginx on 127.0.0.1:8080.
#   scripts/webhost.sh [start]   install what is missing, start (or restart) and wait until it answers
#   scripts/webhost.sh stop
# Builds nothing: each application folder holds its markup and web.config with its build output in bin/. The host serves
# copies of them (run/webhost/site/<name>, which git ignores), so that what the applications write into their folders
# (the installer's connection strings, the admin password, charts, logs) leaves the checkout as it is. Each start
# copies the folders afresh, keeping the connection strings written into the served web.config files.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN="$ROOT/run/webhost"
PORT="${WEBHOST_PORT:-8080}"
FCGI_PORT="${WEBHOST_FCGI_PORT:-9100}"
export MONO_IOMAP=all
# The managed watcher sees a changed web.config in a served copy and restarts the application, as ASP.NET does.
export MONO_MANAGED_WATCHER=1

stop() {
  if [ -f "$RUN/nginx.pid" ]; then kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true; fi
  if [ -f "$RUN/fastcgi.pid" ]; then kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true; fi
  rm -f "$RUN/nginx.pid" "$RUN/fastcgi.pid"
  sleep 1
}

if [ "$1" = "stop" ]; then stop; exit 0; fi

keep_connection_strings() { # $1: a copy's web.config as served so far, $2: its refreshed web.config
  python3 - "$1" "$2" <<'PY'
import re, sys
add = r"<add\b[^>]*\bconnectionString=[^>]*>"
attr = lambda tag, name: (re.search(r'\b%s="([^"]*)"' % name, tag) or [None, None])[1]
kept = {attr(t, "name"): attr(t, "connectionString") for t in re.findall(add, open(sys.argv[1], encoding="utf-8-sig").read())}
def put(m):
    value = kept.get(attr(m.group(0), "name"))
    return m.group(0) if value is None else re.sub(r'\bconnectionString="[^"]*"', lambda _: 'connectionString="%s"' % value, m.group(0))
text = re.sub(add, put, open(sys.argv[2], encoding="utf-8-sig").read())
open(sys.argv[2], "w", encoding="utf-8").write(text)
PY
}

if ! command -v nginx >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v curl >/dev/null; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get -o DPkg::Lock::Timeout=600 update -q >/dev/null
  apt-get -o DPkg::Lock::Timeout=600 install -y -q nginx-light mono-fastcgi-server4 mono-xsp4-base curl >/dev/null
fi

stop
# The applications sit side by side under one site folder, as the setup program (004) lays them out
# (<install root>\lanvoVan, <install root>\SRSConnect, ...): the installer finds the other
# applications' config files from there.
mkdir -p "$RUN/site"
APPS=""
FIRST=""
while read -r vpath dir; do
  case "$vpath" in ''|'#'*) continue ;; esac
  app="$RUN/site$vpath"
  served=""
  if [ -f "$app/web.config" ]; then served="$(mktemp)"; cp "$app/web.config" "$served"; fi
  rm -rf "$app" # (where an earlier host linked the repository's folder, only the link)
  cp -a "$ROOT/$dir" "$app"
  if [ -n "$served" ]; then keep_connection_strings "$served" "$app/web.config"; rm -f "$served"; fi
  APPS="$APPS${APPS:+,}$vpath:$RUN/site$vpath"
  [ -n "$FIRST" ] || FIRST="$vpath"
done < "$ROOT/scripts/webapps.txt"

cat > "$RUN/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 256; }
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/tmp-body;
  fastcgi_temp_path $RUN/tmp-fastcgi;
  proxy_temp_path $RUN/tmp-proxy;
  uwsgi_temp_path $RUN/tmp-uwsgi;
  scgi_temp_path $RUN/tmp-scgi;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$PORT;
    server_name 127.0.0.1;
    root $ROOT;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      fastcgi_read_timeout 600s;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF

setsid fastcgi-mono-server4 --applications="$APPS" --socket=tcp:127.0.0.1:$FCGI_PORT \
  --logfile="$RUN/fastcgi.log" --loglevels=Standard --printlog </dev/null >"$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf" -p "$RUN"

# Wait until the first application answers (its first request compiles the markup).
for i in $(seq 1 120); do
  code=$(curl -s -o /dev/null -w '%{http_code}' --max-time 60 "http://127.0.0.1:$PORT$FIRST/" || true)
  case "$code" in 000|502|503|504) sleep 1 ;; *) echo "web host up on http://127.0.0.1:$PORT ($APPS)"; exit 0 ;; esac
done
echo "web host did not answer; see $RUN" >&2
exit 1
