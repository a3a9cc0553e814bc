#!/bin/bash
# Builds the module, the stand-ins and the tests, starts the SQL Server stand-in and the site (./start.sh),
# runs the tests, and stops what it started.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
trap './start.sh stop >/dev/null' EXIT
export DB=$PWD/run/test.db      # the tests start on a new database
rm -f "$DB" "$DB"-*
./start.sh
dotnet test tests/CashTests.vbproj -nologo
