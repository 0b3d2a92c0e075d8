#!/bin/bash
# The web host on http://127.0.0.1:8081: part 002's site at / (a SharePoint site with its
# "Shared Documents" library), and part 003's example at /Reports/, served by mono-fastcgi-server4 behind nginx.
# ./host.sh start | ./host.sh stop (stops what start recorded in .host/pids).
cd "$(dirname "$0")"
case "$1" in
start)
  mkdir -p .host "002_SampleSPSDocumentUtil/site/Shared Documents"
  fastcgi-mono-server4 /applications=/:$PWD/002_SampleSPSDocumentUtil/site/,/Reports:$PWD/003_SampleSPSLibraryDelivery/example/ \
    /socket=tcp:127.0.0.1:9081 > .host/fastcgi.log 2>&1 &
  echo $! > .host/pids
  nginx -p "$PWD/" -c host/nginx.conf > .host/nginx.log 2>&1 &
  echo $! >> .host/pids
  for i in $(seq 60); do
    curl -sf -o /dev/null http://127.0.0.1:8081/_vti_bin/DocumentUtil.asmx?wsdl && exit 0
    sleep 1
  done
  echo "host did not start; see .host/" >&2; exit 1;;
stop)
  [ -f .host/pids ] || exit 0
  for pid in $(cat .host/pids); do kill $pid 2>/dev/null && tail --pid=$pid -f /dev/null; done
  rm .host/pids;;
esac
