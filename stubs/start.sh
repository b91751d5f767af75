#!/usr/bin/env bash
# Starts the service off Windows, in run/, a folder that stands for the Windows machine: the sample
# windows-host.json (jobs marked @NOW@ submitted now), the empty spool folder, then the service.
set -euo pipefail
cd "$(dirname "$0")/.."
mkdir -p 'run/C:\Windows\System32\spool\PRINTERS'
sed "s/@NOW@/$(date -u +%Y%m%d%H%M%S).000000+000/" stubs/windows-host.json > run/windows-host.json
cd run
exec dotnet run --project ../PrintMonitorService
