#!/usr/bin/env bash
# Installs what this machine lacks (Debian packages), builds every project and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
pkgs="mono-complete libgdiplus xvfb xauth fonts-ipafont-gothic fonts-liberation2 python3-pyftpdlib postgresql python3-psycopg2 cups printer-driver-cups-pdf poppler-utils libreoffice-calc qpdf imagemagick"
missing=$(for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
sudo=; [ "$(id -u)" = 0 ] || sudo=sudo
if [ -n "$missing" ]; then
  $sudo apt-get update -q
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -q $missing
fi
export MONO_IOMAP=all
dotnet build All.sln
stubs/SqlServer/start.sh  # the SQL Server stand-in on 127.0.0.1:1433
# The printer: CUPS with a cups-pdf queue "PDF" (the default), which writes each job to ~/PDF of the printing user.
pgrep -x cupsd >/dev/null || $sudo cupsd
lpstat -p PDF >/dev/null 2>&1 || $sudo lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
$sudo lpadmin -d PDF
# -noreset: Xvfb would otherwise reset (refusing connections) whenever one test host closes the last window
# while another is about to open one.
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test All.sln --no-build
