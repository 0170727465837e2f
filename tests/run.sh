#!/usr/bin/env bash
# Builds the program and its tests, then runs every test under Mono in a virtual display, with
# HOME (where Mono keeps HKEY_CURRENT_USER) and the temp folder in fresh folders; the temp folder's
# path holds a space, as user folders often do.
set -e
cd "$(dirname "$0")/.."
dotnet build tests -nologo -v q
paquets=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
HOME=$(mktemp -d) && temp=$(mktemp -d -t "dossier temp.XXXXXX") && export HOME
xvfb-run -a env TMPDIR="$temp" Tmp="$temp" MONO_IOMAP=all mono "$paquets/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/GestionFichier.Tests.dll -parallel none
