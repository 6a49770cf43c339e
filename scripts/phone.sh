#!/usr/bin/env bash
# Starts a phone (the phone stand-in, stubs/Phone) on the text screen, over the phone folder given.
# Its servers start with the first phone and stay for the next ones: the CVData data service
# stand-in (stubs/CVDataService, CVDATA_PORT, default 8091, settings from its settings.json) and
# moto's S3 server (S3_PORT, default 8092) with the app's bucket. `phone.sh stop` stops them.
# The phone's log goes to FOLDER/phone.log.
set -euo pipefail
top="$(cd "$(dirname "$0")/.." && pwd)"
cvport="${CVDATA_PORT:-8091}"; s3port="${S3_PORT:-8092}"
run="$top/.run"; mkdir -p "$run"
if [ "${1:-}" = "stop" ]; then
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null; rm -f "$p"; done
  exit 0
fi
[ $# -eq 1 ] || { echo "usage: $0 PHONE_FOLDER | stop" >&2; exit 2; }
phone="$(realpath -m "$1")"; mkdir -p "$phone"
dotnet build "$top/stubs/Phone/Phone.csproj" -nologo -v q >/dev/null
dotnet build "$top/stubs/CVDataService/CVDataService.csproj" -nologo -v q >/dev/null
export AWS_ACCESS_KEY_ID=testing AWS_SECRET_ACCESS_KEY=testing AWS_DEFAULT_REGION=us-west-2
if ! curl -sf "http://127.0.0.1:$s3port/moto-api/" >/dev/null; then
  moto_server -H 127.0.0.1 -p "$s3port" >"$run/moto.log" 2>&1 & echo $! >"$run/moto.pid"
  for _ in $(seq 50); do curl -sf "http://127.0.0.1:$s3port/moto-api/" >/dev/null && break; sleep 0.2; done
  aws --endpoint-url "http://127.0.0.1:$s3port" s3 mb s3://tc2photos >/dev/null
fi
if ! curl -s "http://127.0.0.1:$cvport/settings" >/dev/null; then
  dotnet "$top/stubs/CVDataService/bin/Debug/net10.0/CVDataService.dll" "$cvport" "$run/outbox" \
    "$top/stubs/CVDataService/settings.json" >"$run/cvdata.log" 2>&1 & echo $! >"$run/cvdata.pid"
  for _ in $(seq 50); do curl -s "http://127.0.0.1:$cvport/settings" >/dev/null && break; sleep 0.2; done
fi
export CVDATA_URL="http://127.0.0.1:$cvport" AWS_ENDPOINT_URL_S3="http://127.0.0.1:$s3port"
exec dotnet "$top/stubs/Phone/bin/Debug/net10.0/Phone.dll" "$phone" 2>>"$phone/phone.log"
