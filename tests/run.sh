#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Mono in a home
# folder of their own (registry, install folder, desktop).
set -eu
cd "$(dirname "$0")"
dotnet build AlviRa.Tests.vbproj -nologo -v q
out=$(pwd)/bin/Debug/net48
home=$(mktemp -d)
cd "$home"
HOME=$home XDG_DATA_HOME= XDG_CONFIG_HOME= MONO_IOMAP=all mono "$out/runner/xunit.console.exe" "$out/AlviRa.Tests.dll" -noappdomain "$@"
