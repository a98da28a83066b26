#!/bin/sh
# Builds FileFinder and starts it under Mono; the arguments (folders to search) go to the program.
root="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$root/src" -nologo -v q >/dev/null || exit 1
MONO_IOMAP=all exec mono "$root/src/bin/Debug/net48/FileFinder.exe" "$@"
