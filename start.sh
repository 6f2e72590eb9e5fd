#!/usr/bin/env bash
# Builds VelsaVel, creates the stand-in database when missing, and serves src/ as the application /VelsaVel with
# fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT (default 8080) until stopped (Ctrl-C); then it ends the two
# processes it started.
set -eu
cd "$(dirname "$0")"
ROOT=$PWD
PORT=${PORT:-8080}

dotnet build src/VelsaVel.vbproj
DB=src/App_Data/VelsaVel.db
mkdir -p src/App_Data/Mail src/App_Data/Logs src/App_Data/KB src/App_Data/Files
if [ ! -f "$DB" ]; then
  mono src/bin/SqlServer.exe "$DB" stubs/SqlServer/schema.sql stubs/SqlServer/seed.sql || { rm -f "$DB"; exit 1; }
fi

# a free loopback port for the FastCGI server
FPORT=$((PORT + 1))
while (echo >"/dev/tcp/127.0.0.1/$FPORT") 2>/dev/null; do FPORT=$((FPORT + 1)); done

T=$(mktemp -d)
chmod 755 "$T"
cat >"$T/nginx.conf" <<EOF
daemon off;
pid $T/nginx.pid;
error_log $T/error.log;
worker_processes 1;
events { worker_connections 256; }
http {
  access_log $T/access.log;
  client_body_temp_path $T/body;
  fastcgi_temp_path $T/fastcgi;
  proxy_temp_path $T/proxy;
  uwsgi_temp_path $T/uwsgi;
  scgi_temp_path $T/scgi;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$PORT;
    location /VelsaVel/ {
      alias $ROOT/src/;
      fastcgi_pass 127.0.0.1:$FPORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$request_filename;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF

PIDS=()
stop() {
  trap - INT TERM EXIT
  for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null || true; done
  for p in "${PIDS[@]}"; do wait "$p" 2>/dev/null || true; done
  rm -rf "$T"
}
trap stop EXIT
trap 'exit 0' INT TERM

# stubs/ first on the PATH: its vbnc compiles the VB markup
PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 "/applications=/VelsaVel:$ROOT/src/" \
  "/socket=tcp:127.0.0.1:$FPORT" >"$T/fastcgi.log" 2>&1 &
PIDS+=($!)
nginx -p "$T" -e "$T/error.log" -c "$T/nginx.conf" &
PIDS+=($!)

echo "VelsaVel: http://127.0.0.1:$PORT/VelsaVel/ (for example http://127.0.0.1:$PORT/VelsaVel/MyProfile.aspx; Ctrl-C stops)"
wait -n "${PIDS[@]}" || true
echo "a server stopped unexpectedly; its log:" >&2
tail -n 20 "$T/fastcgi.log" "$T/error.log" >&2
exit 1
