#!/usr/bin/env bash
# Starts the Updater (fUpdateMain) under Mono: starts the update-server stand-in (it adds the hosts entry for
# downloads.example and www.vendor.example), builds the program and runs it with MONO_IOMAP=all. Its switches
# (/s /n /h /m /i /r) are handed on. Needs a display (DISPLAY).
set -eu
cd "$(dirname "$0")"
../stubs/updateserver/serve.sh start
dotnet build src/OLMonitorUpdater.vbproj -nologo -v quiet -clp:ErrorsOnly >/dev/null
MONO_IOMAP=all exec mono src/bin/Debug/net48/OLMonitorUpdater.exe "$@"
