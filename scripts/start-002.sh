#!/usr/bin/env bash
# Starts 002 (the updater) under Mono with its six arguments:
#   scripts/start-002.sh URL SHA256 TARGET_EXE PID VERSION NOTES
# It runs without MONO_IOMAP from /tmp/suite-002: its C:\ProgramData\DRAVOVO\Updates folder is then a relative folder there.
set -uo pipefail
source "$(dirname "$0")/services.sh"
cd "$suite_root"
dotnet build 002_IxteNex/src/IxteNex.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
suite_display
unset MONO_IOMAP
exe="$suite_root/002_IxteNex/src/bin/Debug/net48/IxteNex.exe"
mkdir -p /tmp/suite-002 && cd /tmp/suite-002
mono "$exe" "$@"
