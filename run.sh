#!/usr/bin/env bash
# bash run.sh start : builds the site and serves it on http://127.0.0.1:8080 with its stand-ins, until stopped.
# bash run.sh test  : builds, starts the same, runs the tests in tests/, stops what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
run="$root/.run"
mkdir -p "$run/nginx"
pids=()
stop() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap stop EXIT INT TERM

for p in src/TestMaster.vbproj stubs/SqlServer/SqlServer.vbproj stubs/Vatsim/Vatsim.vbproj; do dotnet build "$root/$p" -nologo -v q; done
export TESTMASTER_DB="$run/testmaster.db" VATSIM_DATA="$root/stubs/Vatsim/vatsim.json"
if [ "${1:-start}" = test ]; then
  # Tests start from an empty database and a copy of the network's data that they may change.
  rm -rf "$TESTMASTER_DB" "$run/maildir"; cp "$VATSIM_DATA" "$run/vatsim.json"; VATSIM_DATA="$run/vatsim.json"
fi
dotnet "$root/stubs/Vatsim/bin/Debug/net10.0/Vatsim.dll" "$VATSIM_DATA" & pids+=($!)
export MAILDIR="$run/maildir"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$MAILDIR" & pids+=($!)
dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$TESTMASTER_DB" "$root/src/App_Data/Schema.sql" & pids+=($!)

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx/nginx.pid;
error_log $run/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/nginx; fastcgi_temp_path $run/nginx; proxy_temp_path $run/nginx;
  uwsgi_temp_path $run/nginx; scgi_temp_path $run/nginx;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9001;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9001 > "$run/mono.log" 2>&1 & pids+=($!)
nginx -c "$run/nginx.conf" & pids+=($!)

for i in $(seq 1 60); do
  curl -sf -o /dev/null "http://127.0.0.1:8080/Scripts/bootstrap.js" && break; sleep 1
done

if [ "${1:-start}" = test ]; then
  dotnet test "$root/tests/Tests.vbproj" -nologo
else
  echo "Serving http://127.0.0.1:8080/ (Ctrl+C stops)"; wait
fi
