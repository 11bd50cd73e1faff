#!/usr/bin/env bash
# Starts the site on 127.0.0.1: SQL Server stand-in, system solution file server, fastcgi-mono-server4 and nginx.
# ./start.sh        install what is missing, build, start, wait for Ctrl-C (then stop)
# ./start.sh stop   stop what a detached start left running (START_DETACH=1 ./start.sh returns after start)
set -u
ROOT="$(cd "$(dirname "$0")" && pwd)"
RUN="$ROOT/.run"
WEBROOT="$ROOT/Bravovo.Framework.Service"
HTTP_PORT="${HTTP_PORT:-8080}"
FCGI_PORT="${FCGI_PORT:-9000}"
SQLPORT="${SQLPORT:-14333}"
SQL_LOGIN="${SQL_LOGIN:-sa}"
SQL_PASSWORD="${SQL_PASSWORD:-Local-sa-1}"
SYSTEM_PORT=8089
SYSTEM_DIR="${SYSTEM_DIR:-$ROOT/Bravovo.Framework.Service/System}"

stop_all() {
  for name in nginx fastcgi system sqlserver; do
    f="$RUN/$name.pid"
    [ -f "$f" ] || continue
    pid="$(cat "$f")"
    if kill -0 "$pid" 2>/dev/null; then
      kill -TERM -- "-$pid" 2>/dev/null || kill -TERM "$pid" 2>/dev/null
      for _ in $(seq 1 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
      kill -KILL -- "-$pid" 2>/dev/null || kill -KILL "$pid" 2>/dev/null
    fi
    rm -f "$f"
    echo "stopped $name"
  done
}

if [ "${1:-}" = "stop" ]; then stop_all; exit 0; fi

wait_for() { # wait_for <seconds> <command...>
  local t="$1"; shift
  for _ in $(seq 1 "$t"); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done
  return 1
}

# start_bg <name> <log> <command...>: own process group, pid in $RUN/<name>.pid
start_bg() {
  local name="$1" log="$2"; shift 2
  setsid "$@" >"$log" 2>&1 < /dev/null &
  echo $! > "$RUN/$name.pid"
}

mkdir -p "$RUN/data" "$RUN/logs" "$SYSTEM_DIR"
missing=""
for p in mono-complete mono-fastcgi-server4 nginx-light wkhtmltopdf; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  echo "installing:$missing"
  { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $missing; } > "$RUN/logs/apt.log" 2>&1 || { tail -20 "$RUN/logs/apt.log"; exit 1; }
fi

stop_all >/dev/null

echo "building..."
dotnet build "$WEBROOT/BravovoFrameworkService.vbproj" > "$RUN/logs/build.log" 2>&1 || { tail -30 "$RUN/logs/build.log"; exit 1; }

if [ -d "$ROOT/stubs/SqlServer" ]; then
  echo "starting SQL Server stand-in on 127.0.0.1:$SQLPORT..."
  start_bg sqlserver "$RUN/logs/sqlserver.log" dotnet run --project "$ROOT/stubs/SqlServer" -- --port "$SQLPORT" --data "$RUN/data" --login "$SQL_LOGIN" --password "$SQL_PASSWORD"
  for i in $(seq 1 300); do
    grep -q "listening on" "$RUN/logs/sqlserver.log" && break
    if [ "$i" = 300 ] || ! kill -0 "$(cat "$RUN/sqlserver.pid")" 2>/dev/null; then
      echo "SQL Server stand-in did not start"; tail -20 "$RUN/logs/sqlserver.log"; stop_all; exit 1
    fi
    sleep 1
  done
else
  echo "no stubs/SqlServer: SQL Server stand-in not started"
fi

start_bg system "$RUN/logs/system.log" python3 -m http.server "$SYSTEM_PORT" --bind 127.0.0.1 --directory "$SYSTEM_DIR"

start_bg fastcgi "$RUN/logs/fastcgi.log" env MONO_IOMAP=all fastcgi-mono-server4 "/applications=/:$WEBROOT" "/socket=tcp:127.0.0.1:$FCGI_PORT"

wait_for 60 bash -c "echo > /dev/tcp/127.0.0.1/$FCGI_PORT" || { echo "fastcgi-mono-server4 did not start"; tail -20 "$RUN/logs/fastcgi.log"; stop_all; exit 1; }

NGINX_USER=""; [ "$(id -u)" = 0 ] && NGINX_USER="user root;"
cat > "$RUN/nginx.conf" <<EOF
$NGINX_USER
daemon off;
worker_processes 1;
pid $RUN/nginx.run.pid;
error_log $RUN/logs/nginx-error.log;
events { worker_connections 256; }
http {
  access_log $RUN/logs/nginx-access.log;
  client_body_temp_path $RUN/nginx-body;
  fastcgi_temp_path $RUN/nginx-fastcgi;
  proxy_temp_path $RUN/nginx-proxy;
  client_max_body_size 100m;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $WEBROOT;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_read_timeout 600;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
EOF
start_bg nginx "$RUN/logs/nginx.log" nginx -c "$RUN/nginx.conf"

wait_for 30 bash -c "echo > /dev/tcp/127.0.0.1/$HTTP_PORT" || { echo "nginx did not start"; cat "$RUN/logs/nginx-error.log"; stop_all; exit 1; }
[ -f "$RUN/sqlserver.pid" ] && echo "SQL Server stand-in: 127.0.0.1,$SQLPORT (login $SQL_LOGIN)"
echo "System solution file: http://127.0.0.1:$SYSTEM_PORT/System.json from $SYSTEM_DIR"
echo "Site: http://127.0.0.1:$HTTP_PORT/  (logs: $RUN/logs, application log: $WEBROOT/logs/Bravovo.log)"

if [ "${START_DETACH:-0}" = "1" ]; then exit 0; fi
trap 'stop_all; exit 0' INT TERM
echo "Ctrl-C stops everything."
while :; do sleep 3600 & wait $!; done
