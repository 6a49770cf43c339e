#!/usr/bin/env bash
# Installs what the build needs (Debian packages), builds everything and runs every test.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
need=(mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-io-compression-filesystem4.0-cil
      libmono-system-xml-linq4.0-cil libmono-cil-dev xvfb xauth xdg-utils xdotool curl)
missing=()
for p in "${need[@]}"; do dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p"); done
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -qq
  apt-get install -y -qq --no-install-recommends "${missing[@]}" >/dev/null
fi
dotnet build 002_FileTransferApp/src/App.vbproj -nologo -v q
dotnet build stubs/FileService/FileService.vbproj -nologo -v q
dotnet build tests/Desktop.Tests/Desktop.Tests.vbproj -nologo -v q
dotnet build 002_FileTransferApp/FileTransferApp.csproj -nologo -v q
dotnet build 001_FileTransferAppDroid/FileTransferApp.Droid.csproj -nologo -v q
export MONO_IOMAP=all
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
logs="$(mktemp -d)"
status=0
(cd tests/Desktop.Tests/bin/Debug/net48 &&
  timeout 600 xvfb-run -a mono "$runner" Desktop.Tests.dll -noshadow) | tee "$logs/desktop" || status=1
# The phone tests start the data service stand-in and moto's S3 server (moto_server) themselves.
command -v moto_server >/dev/null || { echo "moto_server (pip package moto[server]) is needed" >&2; exit 1; }
timeout 1200 dotnet test tests/Phone.Tests -nologo | tee "$logs/phone" || status=1
# One closing line for both runners.
read -r dt df < <(grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" "$logs/desktop" |
  awk -F'[:,] *' '{print $2-$4-$6-$8, $4+$6}') || true
read -r pf pp < <(grep -oE "Failed: +[0-9]+, Passed: +[0-9]+" "$logs/phone" | awk -F'[:,] *' '{print $2, $4}') || true
failed=$(( ${df:-0} + ${pf:-0} ))
[ "$status" -ne 0 ] && [ "$failed" -eq 0 ] && failed=1
echo "$(( ${dt:-0} + ${pp:-0} )) passed, $failed failed"
exit $status
