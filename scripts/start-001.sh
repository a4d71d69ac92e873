#!/usr/bin/env bash
# Starts 001 (the dashboard) on http://127.0.0.1:7070 over the SQL Server stand-in.
#   scripts/start-001.sh [DATA]   DATA: the stand-in's data folder (default /tmp/suite-sqldata; kept between runs)
# If something already answers on 127.0.0.1:1433 (e.g. the stand-in started by scripts/start-003.sh), it is used.
set -uo pipefail
source "$(dirname "$0")/services.sh"
cd "$suite_root"
dotnet build stubs/SqlServer/SqlServer.csproj -c Release -nologo -v q -clp:ErrorsOnly || exit 1
suite_ntlm
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    suite_sql "${1:-/tmp/suite-sqldata}" --script "WhatsAppSenderPro=003_WhatsAppSenderPro/src/Database/WhatsAppSenderPro.schema.sql" || exit 1
fi
cd 001_Services/src && dotnet run -- --Dashboard:Url=http://127.0.0.1:7070
