#!/usr/bin/env bash
# Starts 003 (the desktop program) under Mono, as an installer would leave it on a main computer:
#   scripts/start-003.sh [FOLDER]
# FOLDER (default: a new folder under /tmp) holds the SQL Server stand-in's data, the WhatsApp Web and SMS stand-ins'
# records; on a new folder the stand-in runs 003's schema script into a fresh WhatsAppSenderPro database, so the
# start check finds a fresh setup and opens the first-setup wizard. An X display is started if DISPLAY is not set,
# and a CUPS queue Receipt58 printing to PDF if CUPS is installed.
set -uo pipefail
source "$(dirname "$0")/services.sh"
cd "$suite_root"
for p in "stubs/SqlServer/SqlServer.csproj" "stubs/WhatsAppWeb/WhatsAppWeb.csproj" "stubs/SmsGateway/SmsGateway.csproj"; do
    dotnet build "$p" -c Release -nologo -v q -clp:ErrorsOnly || exit 1
done
dotnet build 003_WhatsAppSenderPro/src/WhatsAppSenderPro.vbproj -nologo -v q -clp:ErrorsOnly || exit 1

folder=${1:-$(mktemp -d /tmp/suite-003.XXXXXX)}
mkdir -p "$folder"
suite_loopback || exit 1
suite_display
suite_sound
suite_ntlm
command -v lpadmin >/dev/null && suite_printer
suite_sql "$folder/sqldata" --script "WhatsAppSenderPro=003_WhatsAppSenderPro/src/Database/WhatsAppSenderPro.schema.sql" || exit 1
suite_messaging "$folder" || exit 1
echo "data, messages and SMS records in $folder"

cd 003_WhatsAppSenderPro/src/bin/Debug/net48 && mono WhatsAppSenderPro.exe
