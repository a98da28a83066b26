#!/bin/sh
# Stand-in for the update site, on 127.0.0.1: serves pagine/utility/filefinder/versione.php
# holding VERSION and pagine/utility/filefinder/FileFinder.exe copied from EXE.
# Usage: serve.sh PORT VERSION EXE
set -e
dir="$(mktemp -d)"
mkdir -p "$dir/pagine/utility/filefinder"
printf '%s\n' "$2" > "$dir/pagine/utility/filefinder/versione.php"
cp "$3" "$dir/pagine/utility/filefinder/FileFinder.exe"
cd "$dir"
exec python3 -m http.server "$1" --bind 127.0.0.1
