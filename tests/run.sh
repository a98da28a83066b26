#!/bin/sh
# Builds the tests and runs them under Mono on $DISPLAY with a HOME of their own.
# Last line: "N passed, N failed"; the exit code is non-zero when a test fails.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q
# The runner runs from the tests' folder as FileFinder.TestRunner.exe, so that the program's
# install code, which copies the running program and its FileFinder* files, has one to copy.
tools="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48"
cp "$tools"/*.dll bin/Debug/net48/
cp "$tools/xunit.console.exe" bin/Debug/net48/FileFinder.TestRunner.exe
cp "$tools/xunit.console.exe.config" bin/Debug/net48/FileFinder.TestRunner.exe.config
export HOME="$(mktemp -d)" MONO_IOMAP=all
rc=0
mono bin/Debug/net48/FileFinder.TestRunner.exe bin/Debug/net48/FileFinder.Tests.dll -parallel none -noshadow -xml "$HOME/results.xml" || rc=$?
passed=$(grep -o 'passed="[0-9]*"' "$HOME/results.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$HOME/results.xml" | head -1 | tr -dc 0-9)
echo "${passed:-0} passed, ${failed:-0} failed"
exit $rc
