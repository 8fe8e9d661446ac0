#!/usr/bin/env bash
# Starts the update service here as a user would: the stand-in servers and settings (services.sh),
# one published version of the stand-in data service (publish.sh), then the service built into
# UpdateServiceDirPath and run by Debian's mono-service from its folder (without -d:, so that the
# AppDomain WinService makes can load the exe). Stop it with: kill $(cat /tmp/AUTSUpdateService.lock)
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=${UTS_ROOT:-/srv/uts}
bash "$here/services.sh"
bash "$here/publish.sh" 1.0.0.0
dotnet build "$here/../src" -c Release -o "$root/UpdateService" -v q -nologo
cd "$root/UpdateService"
MONO_IOMAP=all mono-service -l:/tmp/AUTSUpdateService.lock AUTSUpdateService.exe
echo "started; log: $root/Log/AUTSUpdateService/$(date +%F).log"
