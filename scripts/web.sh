#!/usr/bin/env bash
# Serves an ASP.NET site folder on 127.0.0.1:PORT: nginx (Debian nginx-light) in front of
# fastcgi-mono-server4 (Debian mono-fastcgi-server4) over a unix socket. Its run files (nginx conf,
# pids, logs, socket) go to run/NAME/. "start" restarts a running one and returns once the site answers.
# nginx declares UTF-8 on text answers without a charset, as ASP.NET does on Windows (Mono leaves it out).
#   bash scripts/web.sh start|stop NAME SITE_DIR PORT
set -u
cd "$(dirname "$0")/.."
if [ $# -lt 2 ]; then echo "usage: $0 start|stop NAME SITE_DIR PORT" >&2; exit 2; fi
action=$1 name=$2 site=${3:-} port=${4:-}
run="$PWD/run/$name"
export MONO_IOMAP=all

stop_pid() {  # stop_pid PIDFILE: ends that process and waits for it
  local f=$1 pid
  [ -f "$f" ] || return 0
  pid=$(cat "$f")
  # Only a process of ours: a stale pid file may name a pid now used by something else.
  if [ -n "$pid" ] && grep -qa -e nginx -e fastcgi-mono "/proc/$pid/cmdline" 2>/dev/null; then
    kill "$pid" 2>/dev/null
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
    kill -0 "$pid" 2>/dev/null && kill -9 "$pid" 2>/dev/null
  fi
  rm -f "$f"
}

stop() {
  stop_pid "$run/nginx.pid"
  stop_pid "$run/fastcgi.pid"
  rm -f "$run/fastcgi.sock"
}

case "$action" in
  stop) stop; exit 0 ;;
  start) ;;
  *) echo "usage: $0 start|stop NAME SITE_DIR PORT" >&2; exit 2 ;;
esac

if [ -z "$site" ] || [ -z "$port" ] || [ ! -d "$site" ]; then
  echo "web.sh: site folder '$site' or port '$port' missing" >&2; exit 2
fi
site=$(cd "$site" && pwd)
stop
mkdir -p "$run/tmp"

cat > "$run/nginx.conf" <<EOF
user $(id -un) $(id -gn);
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  include /etc/nginx/mime.types;
  charset utf-8;
  access_log $run/nginx-access.log;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  proxy_temp_path $run/tmp/proxy;
  scgi_temp_path $run/tmp/scgi;
  uwsgi_temp_path $run/tmp/uwsgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      index Default.aspx default.aspx;
      fastcgi_index Default.aspx;
      fastcgi_pass unix:$run/fastcgi.sock;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF

setsid fastcgi-mono-server4 --applications="/:$site" --socket="unix:$run/fastcgi.sock" \
  --logfile="$run/fastcgi.log" --loglevels=Standard </dev/null >"$run/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"

for _ in $(seq 100); do [ -S "$run/fastcgi.sock" ] && break; sleep 0.2; done
if [ ! -S "$run/fastcgi.sock" ]; then
  echo "web.sh: fastcgi-mono-server4 did not start (see run/$name/fastcgi.out)" >&2; stop; exit 1
fi

nginx -c "$run/nginx.conf" -p "$run" || { echo "web.sh: nginx did not start (see run/$name/nginx-error.log)" >&2; stop; exit 1; }

# The first request compiles the site, which takes a while; any answer from it will do.
code=000
for _ in $(seq 180); do
  code=$(curl -s -o /dev/null -m 60 -w '%{http_code}' "http://127.0.0.1:$port/")
  case "$code" in 000|502|503|504) sleep 1 ;; *) break ;; esac
done
case "$code" in
  000|502|503|504) echo "web.sh: $name on 127.0.0.1:$port does not answer (see run/$name/)" >&2; stop; exit 1 ;;
esac
echo "web.sh: $name serves $site on http://127.0.0.1:$port/ (first answer $code)"
