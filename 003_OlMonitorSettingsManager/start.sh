#!/usr/bin/env bash
# Starts the Settings Manager (main window OlMonitorSettingsManager) under Mono: builds the program with its
# native stand-ins (libkernel32.so, libshell32.so) and runs it with MONO_IOMAP=all. Its arguments (backall,
# /r <backup> <destination>) are handed on. The Explorer stand-in (stubs/explorer/explorer.exe), which the file
# link starts, goes on the PATH. Needs a display (DISPLAY).
set -eu
cd "$(dirname "$0")"
dotnet build src/OlMonitorSettingsManager.vbproj -nologo -v quiet -clp:ErrorsOnly >/dev/null
dotnet build ../stubs/explorer/Explorer.vbproj -nologo -v quiet -clp:ErrorsOnly >/dev/null
PATH="$PWD/../stubs/explorer:$PATH" MONO_IOMAP=all exec mono src/bin/Debug/net48/OlMonitorSettingsManager.exe "$@"
