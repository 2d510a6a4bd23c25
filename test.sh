#!/usr/bin/env bash
# Installs what this machine lacks (Debian packages), builds every project and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
pkgs="mono-complete libgdiplus xvfb xauth fonts-ipafont-gothic python3-pyftpdlib postgresql python3-psycopg2 poppler-utils libreoffice-calc"
missing=$(for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  sudo=; [ "$(id -u)" = 0 ] || sudo=sudo
  $sudo apt-get update -q
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -q $missing
fi
export MONO_IOMAP=all
dotnet build All.sln
stubs/SqlServer/start.sh  # the SQL Server stand-in on 127.0.0.1:1433
# -noreset: Xvfb would otherwise reset (refusing connections) whenever one test host closes the last window
# while another is about to open one.
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test All.sln --no-build
