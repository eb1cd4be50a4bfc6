#!/usr/bin/env bash
# Serves the web application (001_alrotix/src) on http://127.0.0.1:8080/ with Debian's
# fastcgi-mono-server4 behind nginx.
#   scripts/web.sh [start]   start both (idempotent: what already runs is left running)
#   scripts/web.sh stop      stop both
#   scripts/web.sh restart   stop, then start
#   scripts/web.sh status    say what runs
# Settings (environment): WEB_PORT (8080), FCGI_PORT (9000), WEB_WAIT (seconds to wait, 180),
# WEB_ROOT (001_alrotix/src), WEB_RUN (.run).
# Everything this writes (nginx config, pid files, logs) goes under .run/ at the repository root.
set -euo pipefail

REPO="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
WEBROOT="${WEB_ROOT:-$REPO/001_alrotix/src}"
RUN="${WEB_RUN:-$REPO/.run}"
WEB_PORT="${WEB_PORT:-8080}"
FCGI_PORT="${FCGI_PORT:-9000}"
WEB_WAIT="${WEB_WAIT:-180}"
NGINX_CONF="$RUN/nginx.conf"
NGINX_PID="$RUN/nginx.pid"
FCGI_PID="$RUN/fastcgi.pid"
FCGI_LOG="$RUN/fastcgi.log"
URL="http://127.0.0.1:$WEB_PORT/"

log() { echo "web.sh: $*" >&2; }

alive() { # alive PIDFILE -> true when the process named in it runs
  [ -s "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null
}

port_open() { # port_open PORT
  (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null
}

need() {
  command -v "$1" >/dev/null 2>&1 || {
    log "$1 not found; install it: apt-get install -y mono-complete mono-fastcgi-server4 nginx-light"
    exit 1
  }
}

# Mono 6.8's MONO_IOMAP=all maps case when a file is opened but not in File.Exists, which ASP.NET
# asks first: a cold /login.aspx is a 404 when the file is Login.aspx. So nginx rewrites every
# request path to the file's own spelling (nginx's map matches plain strings ignoring case). Files
# whose names differ only in case are left out (each keeps its exact path). Built at each start.
write_case_map() {
  ( cd "$WEBROOT" && find . \( -name bin -o -name obj -o -name node_modules -o -name '.*' -a ! -name . \) -prune -o \
      -type f \( -iname '*.aspx' -o -iname '*.ashx' -o -iname '*.asmx' -o -iname '*.css' -o -iname '*.js' \
      -o -iname '*.png' -o -iname '*.gif' -o -iname '*.jpg' -o -iname '*.jpeg' -o -iname '*.ico' -o -iname '*.svg' \) -print ) |
    sed 's|^\.||' | grep -v '[[:space:]";{}\\$#]' |
    awk '{ low = tolower($0); n[low]++; f[low] = $0 } END { for (k in n) if (n[k] == 1) printf "    %s %s;\n", k, f[k] }' |
    sort >"$RUN/case-map.conf"
}

write_nginx_conf() {
  mkdir -p "$RUN/nginx-tmp" "$RUN/logs"
  write_case_map
  local user_line=""
  # A root master starts its workers as 'nobody'; let them read the tree as its owner instead.
  if [ "$(id -u)" = 0 ]; then
    user_line="user $(stat -c %U "$WEBROOT") $(stat -c %G "$WEBROOT");"
  fi
  cat >"$NGINX_CONF" <<EOF
# Written by scripts/web.sh; edits are overwritten on the next start.
$user_line
worker_processes 1;
daemon on;
pid $NGINX_PID;
error_log $RUN/logs/nginx-error.log warn;

events { worker_connections 256; }

http {
    include /etc/nginx/mime.types;
    default_type application/octet-stream;
    # Mono sends text/html without a charset; the pages are UTF-8 (Web.config responseEncoding).
    charset utf-8;
    charset_types text/html text/css application/javascript;
    access_log $RUN/logs/nginx-access.log;
    client_body_temp_path $RUN/nginx-tmp/client_body;
    fastcgi_temp_path $RUN/nginx-tmp/fastcgi;
    proxy_temp_path $RUN/nginx-tmp/proxy;
    client_max_body_size 20m;
    client_body_buffer_size 256k;
    sendfile on;

    map_hash_bucket_size 256;
    map_hash_max_size 8192;
    map \$uri \$alrotix_real_uri {
        default \$uri;
        include $RUN/case-map.conf;
    }

    server {
        listen 127.0.0.1:$WEB_PORT;
        server_name localhost 127.0.0.1;
        root $WEBROOT;

        if (\$alrotix_real_uri != \$uri) {
            rewrite ^ \$alrotix_real_uri last;
        }

        # Build output, intermediate files and dot-files are not for the browser.
        location ~* ^/(bin|obj|app_data|app_code)(/|$) { return 404; }
        location ~ /\\. { return 404; }

        location = / {
            return 302 /login.aspx;
        }

        # Static assets straight from disk; anything not found there goes to ASP.NET.
        location ~* \.(css|js|png|gif|jpe?g|ico|svg|woff2?|ttf|eot|map)$ {
            try_files \$uri @mono;
            expires 1h;
        }

        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_read_timeout 300s;
        }

        location @mono {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_read_timeout 300s;
        }
    }
}
EOF
}

start_fastcgi() {
  if alive "$FCGI_PID"; then
    log "fastcgi-mono-server4 already running (pid $(cat "$FCGI_PID"))"
    return
  fi
  if port_open "$FCGI_PORT"; then
    log "port $FCGI_PORT is taken by another process; set FCGI_PORT"
    exit 1
  fi
  if [ ! -w "$WEBROOT" ] || [ ! -w "$WEBROOT/Web.config" ]; then
    log "warning: $WEBROOT or its Web.config is not writable (config_municipio saves Web.config)"
  fi
  [ -f "$WEBROOT/bin/alrotix.dll" ] || log "warning: $WEBROOT/bin/alrotix.dll is missing; build first (dotnet build 001_alrotix/src/alrotix.vbproj)"
  : >>"$FCGI_LOG"
  # setsid: the server keeps running after this script and its terminal are gone.
  ( cd "$WEBROOT" && MONO_IOMAP=all MONO_ASPNET_WEBCONFIG_CACHESIZE=2000 exec setsid fastcgi-mono-server4 \
      "/applications=/:$WEBROOT" "/socket=tcp:127.0.0.1:$FCGI_PORT" \
      /printlog /loglevels=Standard \
      >>"$FCGI_LOG" 2>&1 </dev/null ) &
  echo $! >"$FCGI_PID"
  log "fastcgi-mono-server4 started (pid $(cat "$FCGI_PID"), log $FCGI_LOG)"
  local i
  for i in $(seq 1 60); do
    port_open "$FCGI_PORT" && return
    alive "$FCGI_PID" || { log "fastcgi-mono-server4 exited; see $FCGI_LOG"; tail -20 "$FCGI_LOG" >&2; exit 1; }
    sleep 0.5
  done
  log "fastcgi-mono-server4 does not listen on $FCGI_PORT; see $FCGI_LOG"
  exit 1
}

start_nginx() {
  write_nginx_conf
  nginx -t -q -c "$NGINX_CONF" -p "$RUN/" 2>&1 | grep -v 'user" directive' >&2 || true
  if alive "$NGINX_PID"; then
    nginx -c "$NGINX_CONF" -p "$RUN/" -s reload 2>/dev/null || true
    log "nginx already running (pid $(cat "$NGINX_PID")), config reloaded"
    return
  fi
  if port_open "$WEB_PORT"; then
    log "port $WEB_PORT is taken by another process; set WEB_PORT"
    exit 1
  fi
  nginx -c "$NGINX_CONF" -p "$RUN/"
  log "nginx started (pid $(cat "$NGINX_PID"))"
}

wait_ready() {
  # The first request compiles the markup, so it can take a while. Any answer from ASP.NET counts
  # (a page may fail while the database is not up); 502/503/504 means the backend is not there.
  local code="" i
  for i in $(seq 1 "$WEB_WAIT"); do
    code="$(curl -s -o /dev/null -m 60 -w '%{http_code}' "${URL}login.aspx" || true)"
    case "$code" in
      000|502|503|504) sleep 1 ;;
      *) log "ready: ${URL}login.aspx answers $code"; return ;;
    esac
  done
  log "no answer from ${URL}login.aspx after ${WEB_WAIT}s (last status $code); see $FCGI_LOG and $RUN/logs/"
  exit 1
}

stop_pidfile() { # stop_pidfile PIDFILE NAME
  if alive "$1"; then
    local pid; pid="$(cat "$1")"
    kill "$pid" 2>/dev/null || true
    local i
    for i in $(seq 1 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.25; done
    kill -0 "$pid" 2>/dev/null && kill -9 "$pid" 2>/dev/null || true
    log "$2 stopped (pid $pid)"
  fi
  rm -f "$1"
}

stop() {
  if alive "$NGINX_PID"; then
    nginx -c "$NGINX_CONF" -p "$RUN/" -s quit 2>/dev/null || true
    sleep 0.5
  fi
  stop_pidfile "$NGINX_PID" nginx
  stop_pidfile "$FCGI_PID" fastcgi-mono-server4
}

status() {
  alive "$FCGI_PID" && echo "fastcgi-mono-server4: running (pid $(cat "$FCGI_PID"))" || echo "fastcgi-mono-server4: stopped"
  alive "$NGINX_PID" && echo "nginx: running (pid $(cat "$NGINX_PID")) on $URL" || echo "nginx: stopped"
}

case "${1:-start}" in
  start)
    need fastcgi-mono-server4; need nginx; need curl
    mkdir -p "$RUN"
    start_fastcgi
    start_nginx
    wait_ready
    echo "$URL"
    ;;
  stop) stop ;;
  restart) stop; "$0" start ;;
  status) status ;;
  *) echo "usage: $0 [start|stop|restart|status]" >&2; exit 2 ;;
esac
