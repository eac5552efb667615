#!/usr/bin/env bash
# Builds everything (DaemonNios4.sln), starts the stand-in servers and runs all tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build DaemonNios4.sln -nologo -v q
bash stubs/servers.sh start
trap 'bash stubs/servers.sh stop' EXIT
export MONO_IOMAP=all
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" \
  tests/SyncNios4V2.Tests/bin/Debug/net48/SyncNios4V2.Tests.dll \
  tests/DaemonNios4.Tests/bin/Debug/net48/DaemonNios4.Tests.dll \
  -noshadow -xml TestResults.xml || status=$?
python3 -c "
import xml.etree.ElementTree as E
a=E.parse('TestResults.xml').getroot().findall('assembly')
print('%d passed, %d failed, %d skipped' % tuple(sum(int(x.get(k)) for x in a) for k in ('passed','failed','skipped')))" || status=1
exit $status
