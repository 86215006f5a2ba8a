#!/usr/bin/env bash
# Builds every part and the tests, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build UCClient.slnx -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
# Mono's file dialogs open on ~/Desktop and, where it is missing, stop on a message box that nothing answers.
mkdir -p "$HOME/Desktop"
xvfb-run -a mono "$runner" tests/*/bin/*.Tests.dll -noshadow -xml bin/TestResults.xml
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('bin/TestResults.xml').getroot().findall('assembly')
print(f"{sum(int(x.get('passed')) for x in a)} passed, {sum(int(x.get('failed')) for x in a)} failed, {sum(int(x.get('skipped')) for x in a)} skipped")
PY
