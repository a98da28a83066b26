#!/bin/sh
# Builds FileFinder and starts it under Mono, with the stand-ins of stubs/bin on PATH.
# The arguments (folders to search) go to the program.
root="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$root/src" -nologo -v q >/dev/null || exit 1
# stubs/bin first on PATH; the ";folder" at the end is where FindSevenZipExe looks.
PATH="$root/stubs/bin:$PATH:;$root/stubs/bin" MONO_IOMAP=all exec mono "$root/src/bin/Debug/net48/FileFinder.exe" "$@"
