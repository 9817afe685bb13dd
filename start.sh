#!/usr/bin/env bash
# Starts the program here: builds it, serves the update-server stand-in on 127.0.0.1:PORT, points
# the user settings PackageListDownloadLink and EulaDownloadLink at it (in the program's own user
# settings file; the shipped defaults stay), puts the Task Scheduler stand-in on the PATH and runs
# the program under Mono, inside Xvfb where there is no display.
# Usage: bash start.sh [startMinimized]        PORT: $QUARORIO_PORT, 8770 when unset
set -euo pipefail
cd "$(dirname "$0")"
port=${QUARORIO_PORT:-8770}
dotnet build QuaroRio.sln -c Release -nologo -v q

bash stubs/server/serve.sh "$port" &
server=$!
trap 'kill $server 2>/dev/null' EXIT
until curl -sf "http://127.0.0.1:$port/PackageList.pkl" >/dev/null; do
    kill -0 $server || exit 1
    sleep 1
done

settings="${XDG_DATA_HOME:-$HOME/.local/share}/Braretix/QuaroRio/3.3.0.0/user.config"
mkdir -p "$(dirname "$settings")"
python3 - "$settings" "http://127.0.0.1:$port" <<'PY'
import os, sys, xml.etree.ElementTree as ET
path, base = sys.argv[1], sys.argv[2]
root = ET.parse(path).getroot() if os.path.exists(path) else ET.Element('settings')
values = {'PackageListDownloadLink': base + '/PackageList.pkl', 'EulaDownloadLink': base + '/eula.rtf',
          'UpgradeRequired': 'False'}
for name, value in values.items():
    node = root.find(f"setting[@name='{name}']")
    if node is None:
        node = ET.SubElement(root, 'setting', name=name)
    node.text = value
ET.ElementTree(root).write(path, encoding='utf-8', xml_declaration=True)
PY

export MONO_IOMAP=all PATH="$PWD/stubs/schtasks/path:$PATH"
cd QuaroRio/bin/Release/net48
if [ -n "${DISPLAY:-}" ]; then
    mono QuaroRio.exe "$@"
else
    xvfb-run -a mono QuaroRio.exe "$@"
fi
