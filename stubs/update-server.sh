#!/bin/sh
# Stand-in for the update server of 앗!백업 (the real one lives under AppGlobals.AppAdminUrl).
# It builds the program with a higher version into stubs/release/files, writes the list that
# AutoUpdate reads (stubs/release/latest.txt: the version, then "sha256  file" lines) and serves
# both over HTTP on 127.0.0.1 until it is stopped.
# usage: stubs/update-server.sh VERSION [PORT] [broken]
#   broken: the release's ABackup.exe is replaced by a file that does not start.
set -e
cd "$(dirname "$0")/.."
VERSION=$1
PORT=${2:-8765}
REL=stubs/release
rm -rf "$REL"
mkdir -p "$REL/files"
dotnet build src/ABackup.vbproj -c Release -p:Version="$VERSION" -p:IntermediateOutputPath=obj/update-release/ -o "$REL/files" >/dev/null
rm -f "$REL"/files/*.pdb
[ "$3" = broken ] && echo "not a program" > "$REL/files/ABackup.exe"
(cd "$REL/files" && { echo "$VERSION"; sha256sum -- *; } > ../latest.txt)
exec python3 -m http.server "$PORT" --bind 127.0.0.1 --directory "$REL"
