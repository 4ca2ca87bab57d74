#!/bin/bash
# Starts the example (the host's part): EddCheck [--edge] FILE [TABLE], FILE by default
# example/sample.xml. It starts the database stand-in, builds, gives the open-file dialog a screen
# (Xvfb) where none is set, and runs the program under Mono; commands come from standard input.
set -e
args=()
for a in "$@"; do if [ -e "$a" ]; then args+=("$(realpath "$a")"); else args+=("$a"); fi; done
cd "$(dirname "$0")/.."
[ ${#args[@]} -gt 0 ] || args=(example/sample.xml)
bash stubs/db/start.sh >/dev/null
# WriteToFile's share (\\fileserver.example\...) can't be had; under MONO_IOMAP=all its path
# resolves to this local directory, which stands in for it.
mkdir -p /fileserver.example/departments/IT/EquisCustomLogs
dotnet build example/EddCheck.vbproj -nologo -v q >/dev/null
if [ -z "$DISPLAY" ]; then
  Xvfb :99 >/dev/null 2>&1 & xvfb=$!
  export DISPLAY=:99
fi
MONO_IOMAP=all mono example/bin/Debug/net48/EddCheck.exe "${args[@]}" || status=$?
[ -z "$xvfb" ] || kill $xvfb
exit ${status:-0}
