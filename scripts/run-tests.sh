#!/usr/bin/env bash
# Runs every test of a built tree (scripts/test.sh builds it first): starts an X display, the SQL Server stand-in on a
# fresh data folder with 003's schema script and the WhatsApp Web / SMS stand-ins on fresh folders, runs both test
# projects and ends with one line "N passed, N failed". Arguments go to xunit's console runner (e.g. -class VbTests.PermitsTests).
set -uo pipefail
source "$(dirname "$0")/services.sh"
cd "$suite_root"

run=$(mktemp -d /tmp/suite-test.XXXXXX)
suite_loopback || exit 1
suite_display
suite_sound
suite_ntlm
suite_printer
suite_sql "$run/sqldata" --script "WhatsAppSenderPro=003_WhatsAppSenderPro/src/Database/WhatsAppSenderPro.schema.sql" > "$run/sql.log" 2>&1
suite_messaging "$run" > "$run/messaging.log" 2>&1

# The runner is copied beside the tests: under Mono, Application.StartupPath is the runner's folder, and 003 looks there
# for what the build puts beside its exe (libzkfpcsharp.dll, IxteNex.exe, Dashboard/, Database/).
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/* tests/VbTests/bin/Debug/net48/
(cd tests/VbTests/bin/Debug/net48 && timeout 2400 mono xunit.console.exe VbTests.dll -xml "$run/vb.xml" -noshadow -verbose "$@")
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
