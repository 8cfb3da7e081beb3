#!/usr/bin/env bash
# Serves one web application of this folder on 127.0.0.1 through ../serve.sh (fastcgi-mono-server4 behind
# an nginx of its own).
# Usage: ./start.sh UWSAppLocator|CassiniExplorer [port]   (ports 8081 and 8082 by default). Build first: make.
# Runs until stopped (Ctrl+C or SIGTERM), then stops both servers.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"
app="${1:?usage: start.sh UWSAppLocator|CassiniExplorer [port]}"
case "$app" in
    UWSAppLocator) port="${2:-8081}" ;;
    CassiniExplorer) port="${2:-8082}" ;;
    *) echo "unknown application: $app" >&2; exit 2 ;;
esac
root="$here/src/$app"
[ -f "$root/bin/$app.dll" ] || { echo "$root/bin/$app.dll is missing: build first (make)" >&2; exit 1; }

# Windows Installer stand-in (stubs/msi) and the products it reports as installed.
export MSI_PRODUCTS_FILE="${MSI_PRODUCTS_FILE:-$here/../stubs/msi/products.ini}"
export LD_LIBRARY_PATH="$here/../stubs/msi${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"

exec "$here/../serve.sh" "$app" "$root" "$port"
