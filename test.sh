#!/usr/bin/env bash
# Installs what is missing, builds every part and runs all tests under Mono in a virtual display.
set -uo pipefail
cd "$(dirname "$0")"
packages="mono-devel libmono-system-windows-forms4.0-cil libmono-sqlite4.0-cil xvfb xauth sqlite3 gcc fonts-liberation"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null || exit 1
fi
dotnet build dortetro.sln -nologo -v q || exit 1
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
xvfb-run -a -s "-screen 0 480x640x24" mono "$runner" tests/libraries/bin/Debug/net48/libraries.Tests.dll \
  tests/dortetro/bin/Debug/net48/dortetro.Tests.dll -noshadow -parallel none | tee test-results.log
status=$?
# The plain closing line: N passed, N failed.
awk '/Total: /{gsub(/,/,""); t+=$3; e+=$5; f+=$7; s+=$9} END {print t-e-f-s " passed, " e+f " failed, " s " skipped"}' test-results.log
exit $status
