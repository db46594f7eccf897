#!/usr/bin/env bash
# Starts the Settings Manager (main window OlMonitorSettingsManager) under Mono: builds the program with its
# native stand-ins (libkernel32.so, libshell32.so) and runs it with MONO_IOMAP=all. Its arguments (backall,
# /r <backup> <destination>) are handed on. Needs a display (DISPLAY).
set -eu
cd "$(dirname "$0")"
dotnet build src/OlMonitorSettingsManager.vbproj -nologo -v quiet -clp:ErrorsOnly >/dev/null
MONO_IOMAP=all exec mono src/bin/Debug/net48/OlMonitorSettingsManager.exe "$@"
