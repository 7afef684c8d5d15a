#!/usr/bin/env bash
# Starts/stops the stand-in services (stubs/StandIns) on 127.0.0.1, and points a program's
# .config at them.
#   bash stubs/standins.sh start            start StandIns.exe on 127.0.0.1:${STANDINS_PORT:-8790}
#   bash stubs/standins.sh stop
#   bash stubs/standins.sh config FILE.config   add the stand-in addresses (stubs/StandIns/config/*.config)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${STANDINS_PORT:-8790}"
data="${STANDINS_DATA:-/tmp/standins}"
pidfile="$data.pid"
case "${1:-start}" in
  start)
    [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null && exit 0
    exe="$here/StandIns/bin/Debug/StandIns.exe"
    [ -n "${CI:-}" ] && [ -f "$exe" ] || dotnet build "$here/StandIns/StandIns.vbproj" >/dev/null
    mkdir -p "$data"
    nohup mono "$exe" "$port" "$data" >"$data.log" 2>&1 &
    echo $! >"$pidfile"
    for _ in $(seq 50); do curl -s -o /dev/null "http://127.0.0.1:$port/" && break; sleep 0.2; done ;;
  stop)
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
    rm -f "$pidfile" ;;
  config)
    python3 - "$2" "$port" "$here"/StandIns/config/*.config <<'PY'
import sys, xml.etree.ElementTree as ET
target, port, snippets = sys.argv[1], sys.argv[2], sys.argv[3:]
try:
    tree = ET.parse(target); root = tree.getroot()
except (FileNotFoundError, ET.ParseError):
    root = ET.Element("configuration"); tree = ET.ElementTree(root)
sections = root.find("configSections")
if sections is None:
    sections = ET.Element("configSections"); root.insert(0, sections)
group = sections.find("sectionGroup[@name='applicationSettings']")
if group is None:
    group = ET.SubElement(sections, "sectionGroup", name="applicationSettings",
        type="System.Configuration.ApplicationSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
appset = root.find("applicationSettings")
if appset is None:
    appset = ET.SubElement(root, "applicationSettings")
for s in snippets:
    block = ET.fromstring(open(s).read().replace("PORT", port))
    for old in appset.findall(block.tag): appset.remove(old)
    appset.append(block)
    if group.find("section[@name='%s']" % block.tag) is None:
        ET.SubElement(group, "section", name=block.tag,
            type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
ns = "urn:schemas-microsoft-com:asm.v1"
text = ET.tostring(root, encoding="unicode").replace(' xmlns:ns0="%s"' % ns, "")
text = text.replace("<ns0:assemblyBinding>", '<assemblyBinding xmlns="%s">' % ns).replace("ns0:", "")
open(target, "w", encoding="utf-8").write('<?xml version="1.0" encoding="utf-8"?>\n' + text)
PY
    ;;
esac
