#!/usr/bin/env bash
# Starts the Launcher as a user runs it: builds, starts MariaDB (db/mariadb.sh) and the web stand-in
# (stubs/WebServer) serving the built program as the installation, points the launcher's settings at
# it, then runs Launcher.exe under the user's display (or Xvfb when there is none), and keeps the
# stand-in up until the TimeStudio_main the launcher started ends. Arguments go to the launcher (e.g.
# -verbose, -uninstall), after -host_cloud=<the stand-in>.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Attendance.sln -c Release -nologo -v q >/dev/null
bash db/mariadb.sh start

out=002_Launcher/bin/Release/net48
web=$PWD/.build/web
files=$web/TimeStudio/files
rm -rf "$files" "$web/port" && mkdir -p "$files/installation" "$files/launcher" "$files/utility"
main=$(ls -d 003_telvetix/TimeStudio_main/bin/Release/net48 2>/dev/null || echo "$out")
cp "$main"/*.dll "$main"/*.exe "$main"/*.config "$main"/*.so "$files/installation/"
rm -f "$files/installation/Launcher.exe" "$files/installation/Launcher.exe.config"
cp "$out/Launcher.exe" "$files/launcher/"
# placeholders for the utility downloads
echo "remote assistance tool placeholder" >"$files/utility/lanneVex_Supremo.exe"
python3 -c "import zipfile,sys; zipfile.ZipFile(sys.argv[1],'w').writestr('HeidiSQL/heidisql.exe','database tool placeholder')" "$files/utility/HeidiSQL.zip"

mono stubs/WebServer/bin/Release/net48/WebServer.exe --root "$web" --port 0 >"$web/server.out" &
server=$!
trap 'kill $server 2>/dev/null' EXIT
for _ in $(seq 50); do [ -s "$web/port" ] && break; sleep 0.1; done
host="http://127.0.0.1:$(cat "$web/port")"

# the launcher reads WebHost and URL_Test from [launcher] of the machine-wide settings.ini
ini=/usr/share/iAccess/TimeStudio/settings.ini
python3 - "$ini" "$host" <<'PY'
import configparser, os, sys
ini, host = sys.argv[1], sys.argv[2]
c = configparser.ConfigParser(); c.optionxform = str
if os.path.exists(ini): c.read(ini, encoding='utf-8-sig')
if not c.has_section('launcher'): c.add_section('launcher')
c['launcher']['WebHost'] = host
c['launcher']['URL_Test'] = host + '/services/testproxy.php'
c['launcher']['shutdown'] = '0'  # TimeStudio_main ends when it reads 1
os.makedirs(os.path.dirname(ini), exist_ok=True)
with open(ini, 'w', encoding='utf-8') as f: c.write(f, space_around_delimiters=False)
PY

# the launcher replaces its own file when the server offers another: run a copy
mkdir -p .build/launcher && cp "$out"/*.dll "$out"/*.exe "$out"/*.config "$out"/*.so .build/launcher/
export MONO_IOMAP=all Username=${USER:-$(id -un)}
# -host_cloud: the cloud host of TimeStudio_main in debug (the launcher hands on its arguments, -verbose as -debug)
if [ -n "${DISPLAY:-}" ]; then mono .build/launcher/Launcher.exe -host_cloud="$host" "$@"; else xvfb-run -a mono .build/launcher/Launcher.exe -host_cloud="$host" "$@"; fi
# the stand-in stays up while the TimeStudio_main the launcher started (with these arguments) runs
while pgrep -f "host_cloud=$host" >/dev/null; do sleep 1; done
