#!/usr/bin/env bash
# Installs what is missing, builds, and serves the stand-ins and the service until Ctrl-C.
. "$(dirname "$0")/host/setup.sh"
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 & pids+=($!)
nginx -p "$PWD" -c host/nginx.conf & pids+=($!)
echo "Serving http://127.0.0.1:8080/AlroNix.asmx (Ctrl-C stops)"
wait
