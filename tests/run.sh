#!/usr/bin/env bash
# Builds the program and its tests, then runs every test under Mono in a virtual display, with
# HOME (where Mono keeps HKEY_CURRENT_USER) and the temp folder in fresh folders.
set -e
cd "$(dirname "$0")/.."
dotnet build tests -nologo -v q
paquets=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
HOME=$(mktemp -d) && TMPDIR=$(mktemp -d) && export HOME TMPDIR
export Tmp=$TMPDIR MONO_IOMAP=all
xvfb-run -a mono "$paquets/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/GestionFichier.Tests.dll -parallel none
