#!/usr/bin/env bash
# Starts a program on a local MariaDB: scripts/start.sh belbetor|tortalix
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
case "${1:-}" in
  belbetor) proj="$root/001_BelbeTor/src"; exe=BelbeTor; port=3309;;
  tortalix) proj="$root/002_TortaLix/src"; exe=TortaLix; port=3311;;
  *) echo "usage: $0 belbetor|tortalix"; exit 2;;
esac
(echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null || bash "$root/scripts/db.sh" "/tmp/pos-db-$port" "$port"
[ -f "$proj/bin/Release/net48/$exe.exe" ] || dotnet build "$proj/$exe.vbproj" -c Release -nologo -v q
export PATH="$root/stubs/bin:$PATH" MONO_IOMAP=all
cd "$proj/bin/Release/net48" && exec mono "$exe.exe"
