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
export MONO_IOMAP=all
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
(cd tests/Desktop.Tests/bin/Debug/net48 &&
  timeout 600 xvfb-run -a mono "$runner" Desktop.Tests.dll -noshadow)
# The phone tests start the data service stand-in and moto's S3 server (moto_server) themselves.
command -v moto_server >/dev/null || { echo "moto_server (pip package moto[server]) is needed" >&2; exit 1; }
timeout 1200 dotnet test tests/Phone.Tests -nologo
