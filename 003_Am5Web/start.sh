#!/usr/bin/env bash
# Serves Am5Web on 127.0.0.1 (port 8083 by default) through ../serve.sh (fastcgi-mono-server4 behind an
# nginx of its own).
# Makes the database src/App_Data/am5.db anew from src/App_Data/am5.sql, naming this machine as the PC
# that runs the web application. Usage: ./start.sh [port]. Build first: make.
# Runs until stopped (Ctrl+C or SIGTERM), then stops both servers.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"
port="${1:-8083}"
root="$here/src"
[ -f "$root/bin/Am5Web.dll" ] || { echo "$root/bin/Am5Web.dll is missing: build first (make)" >&2; exit 1; }

rm -f "$root/App_Data/am5.db"
sqlite3 "$root/App_Data/am5.db" < "$root/App_Data/am5.sql"
sqlite3 "$root/App_Data/am5.db" ".parameter set @name '$(uname -n)'" "UPDATE PC SET PC_Name = @name WHERE ID = 1"

# Mono's ASP.NET compiles the Visual Basic pages with vbnc: the stand-in in stubs/vbnc.
export PATH="$here/../stubs/vbnc:$PATH"

exec "$here/../serve.sh" Am5Web "$root" "$port"
