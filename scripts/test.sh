#!/usr/bin/env bash
# Builds the three programs, the stand-ins and the tests, starts what the tests use, runs every test and
# ends with one line "N passed, N failed". Exits non-zero on a build error or a failed test.
set -uo pipefail
source "$(dirname "$0")/services.sh"
cd "$suite_root"

build() { dotnet build "$@" -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed (build of $1)"; exit 1; }; }
build stubs/SqlServer/SqlServer.csproj -c Release
build 001_Services/src/DRAVOVO.Dashboard.Web.csproj
build tests/VbTests/VbTests.vbproj          # builds 003 and 002 with it
build tests/DashboardTests/DashboardTests.csproj

run=$(mktemp -d /tmp/suite-test.XXXXXX)
suite_display
suite_ntlm
suite_sql "$run/sqldata" --script "WhatsAppSenderPro=003_WhatsAppSenderPro/src/Database/WhatsAppSenderPro.schema.sql" > "$run/sql.log" 2>&1

runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
(cd tests/VbTests/bin/Debug/net48 && mono "$runner" VbTests.dll -xml "$run/vb.xml" -noshadow)
dotnet test tests/DashboardTests/DashboardTests.csproj --no-build --logger "trx;LogFileName=$run/dash.trx"

python3 - "$run/vb.xml" "$run/dash.trx" <<'PY'
import sys, re, xml.etree.ElementTree as ET
passed = failed = 0
try:
    for a in ET.parse(sys.argv[1]).getroot().iter("assembly"):
        passed += int(a.get("passed", 0)); failed += int(a.get("failed", 0)) + int(a.get("errors", 0))
except Exception as e:
    print("no VB test results:", e); failed += 1
try:
    c = ET.parse(sys.argv[2]).getroot().find(".//{*}Counters")
    passed += int(c.get("passed")); failed += int(c.get("failed")) + int(c.get("error", 0)) + int(c.get("timeout", 0))
except Exception as e:
    print("no dashboard test results:", e); failed += 1
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed else 0)
PY
