#!/usr/bin/env bash
# Serves the upload handler at http://127.0.0.1:8084/upload.ashx: Debian's fastcgi-mono-server4 on
# 127.0.0.1:9004 behind nginx (nginx.conf). Build first (dotnet build LorraNor.sln). "stop" ends both.
cd "$(dirname "$0")" && dir=$PWD && run=/tmp/uploadhandler
if [ "${1:-}" = stop ]; then
  nginx -p "$dir/" -c nginx.conf -s stop; kill "$(cat $run/fastcgi.pid)"; exit
fi
mkdir -p "$run" upload
fastcgi-mono-server4 /applications=/:"$dir" /socket=tcp:127.0.0.1:9004 >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
nginx -p "$dir/" -c nginx.conf
echo "Send a picture: curl -F picture=@photo.jpg http://127.0.0.1:8084/upload.ashx"
