#!/usr/bin/env bash
# Builds the three programs, the stand-ins and the tests, starts what the tests use, runs every test and
# ends with one line "N passed, N failed" (scripts/run-tests.sh). Exits non-zero on a build error or a failed test.
set -uo pipefail
cd "$(dirname "$0")/.."

build() { dotnet build "$@" -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed (build of $1)"; exit 1; }; }
build stubs/SqlServer/SqlServer.csproj -c Release
build stubs/WhatsAppWeb/WhatsAppWeb.csproj -c Release
build stubs/SmsGateway/SmsGateway.csproj -c Release
build 001_Services/src/DRAVOVO.Dashboard.Web.csproj
build tests/VbTests/VbTests.vbproj          # builds 003 and 002 with it
build tests/DashboardTests/DashboardTests.csproj

exec bash scripts/run-tests.sh
