#!/usr/bin/env bash
# Starts the fileservice stand-in (stubs/FileService) and the desktop client with the given switches.
# Settings: FILESERVICE_PORT (8085), FILESERVICE_USER (bob), FILESERVICE_PASSWORD (secret),
# FILESERVICE_ROOT (./fileservice-data: files in waiting/ are served for download, uploads land in received/).
# Without DISPLAY the client runs on its own Xvfb, and the upload's summary box is closed by xdotool.
set -euo pipefail
top="$(cd "$(dirname "$0")/.." && pwd)"
port="${FILESERVICE_PORT:-8085}"; user="${FILESERVICE_USER:-bob}"; pass="${FILESERVICE_PASSWORD:-secret}"
root="$(realpath -m "${FILESERVICE_ROOT:-fileservice-data}")"
mkdir -p "$root/waiting" "$root/received"
[ -f "$top/002_FileTransferApp/src/bin/Debug/net48/FileTransferApp.exe" ] || dotnet build "$top/002_FileTransferApp/src/App.vbproj" -nologo -v q
[ -f "$top/stubs/FileService/bin/Debug/net48/FileService.exe" ] || dotnet build "$top/stubs/FileService/FileService.vbproj" -nologo -v q
export MONO_IOMAP=all
mono "$top/stubs/FileService/bin/Debug/net48/FileService.exe" "$port" "$user" "$pass" "$root/waiting" "$root/received" &
server=$!
pids=("$server")
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
sleep 1
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:$((50 + RANDOM % 400))
  Xvfb "$DISPLAY" -screen 0 1024x768x24 >/dev/null 2>&1 & pids+=($!)
  sleep 1
  if [[ " $* " == *" -m "* ]] && command -v xdotool >/dev/null; then
    ( while sleep 1; do for w in $(xdotool search --name "^Complete" 2>/dev/null); do xdotool key --window "$w" Return; done; done ) & pids+=($!)
  fi
fi
echo "fileservice: http://127.0.0.1:$port (user $user), folders $root/waiting and $root/received"
mono "$top/002_FileTransferApp/src/bin/Debug/net48/FileTransferApp.exe" "$@"
