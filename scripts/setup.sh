#!/usr/bin/env bash
# Installs what BeldeTix needs to build, run and test on Debian: only what is missing.
set -euo pipefail

PACKAGES="mono-devel mono-fastcgi-server4 libmono-system-web4.0-cil libmono-system-web-extensions4.0-cil
libmono-system-web-services4.0-cil nginx-light mariadb-server mariadb-client curl ca-certificates"

missing=""
for p in $PACKAGES; do
  dpkg -s "$p" 2>/dev/null | grep -q '^Status: install ok installed' || missing="$missing $p"
done

if [ -n "$missing" ]; then
  echo "setup: installing$missing"
  SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
  export DEBIAN_FRONTEND=noninteractive
  $SUDO apt-get update -q
  # nginx and mariadb are started by scripts/start.sh, not by the package's service scripts
  $SUDO apt-get install -y -q --no-install-recommends $missing
fi

if ! command -v dotnet >/dev/null 2>&1; then
  echo "setup: ERROR: the .NET SDK (dotnet) is not on PATH; it builds src/BeldeTix.vbproj and the tests." >&2
  echo "setup: install a .NET SDK (8 or later) and run this again." >&2
  exit 1
fi
