#!/bin/bash
# Builds the program and its tests, then runs the tests under Mono and Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/PriteNor.Tests/PriteNor.Tests.vbproj -nologo -v q
# The instrument stand-in and its preload (Mono's SerialPort on a pty), used by InstrumentTests.
bash stubs/instrument/run.sh --help >/dev/null
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
RESULT=$(mktemp)
STATUS=0
# Each run starts from the default settings (earlier runs leave theirs behind), and with a
# Desktop folder, where Mono's file dialog starts and without which it refuses a typed path.
rm -rf "$HOME/.local/share/Mono development team/PriteNor.Tests_"*
mkdir -p "$HOME/Desktop"
# The runner gets a process group of its own: whatever its tests leave running (a stand-in and its
# socat, after a test or the runner died) is ended with that group.
# Windows Explorer's stand-in (Locate on Disk) is found on the PATH.
PATH="$PWD/stubs/explorer:$PATH" setsid env LD_PRELOAD="$PWD/stubs/instrument/preload.so" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono "$RUNNER" tests/PriteNor.Tests/bin/Debug/net48/PriteNor.Tests.dll -parallel none -xml "$RESULT" "$@" &
RUN=$!
wait $RUN || STATUS=$?
kill -TERM -- -$RUN 2>/dev/null || true
python3 - "$RESULT" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print('%s passed, %s failed' % (a.get('passed'), int(a.get('failed')) + int(a.get('errors', 0))))
PY
rm -f "$RESULT"
exit $STATUS
