#!/bin/bash
# Installs what is missing (Mono, Xvfb, mdbtools, PostgreSQL), starts the database stand-in,
# builds everything and runs the tests.
set -e
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-devel"
command -v Xvfb >/dev/null || need="$need xvfb"
command -v mdb-export >/dev/null || need="$need mdbtools"
if [ -n "$need" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need
fi
bash stubs/db/start.sh
export MONO_IOMAP=all
dotnet test tests/Tests.vbproj
