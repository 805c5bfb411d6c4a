#!/usr/bin/env bash
# README's test command: installs the Debian packages that the build and the tests need where they
# are missing, builds every project, starts the SQL Server stand-in (both schemas, in memory) and a
# display with a window manager, runs every test, then stops what it started.
set -eu
cd "$(dirname "$0")"
packages="mono-complete mono-4.0-service unixodbc tdsodbc xvfb openbox trayer fonts-liberation python3-aiosmtpd"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
dotnet build PELLETO.slnx

work=$(mktemp -d)
dotnet stubs/SqlStandIn/bin/Debug/net10.0/SqlStandIn.dll SollaNo/src/SollaNo.sql ZendaFen/src/ZendaFen.sql > "$work/standin.log" 2>&1 &
standin=$!
Xvfb :97 -screen 0 1280x1024x24 > "$work/xvfb.log" 2>&1 &
display=$!
trap 'kill $standin $display; rm -rf "$work"' EXIT
until grep -q Listening "$work/standin.log"; do kill -0 $standin; sleep 0.2; done
until [ -e /tmp/.X11-unix/X97 ]; do kill -0 $display; sleep 0.2; done
DISPLAY=:97 openbox > "$work/openbox.log" 2>&1 &

# The forms were laid out in Microsoft Sans Serif; Liberation Sans has its metrics (6 x 13 at 8.25 pt),
# so the designers' sizes hold under Mono as they do on Windows.
cat > "$work/fonts.conf" <<XML
<fontconfig>
  <include>/etc/fonts/fonts.conf</include>
  <alias binding="same"><family>Microsoft Sans Serif</family><prefer><family>Liberation Sans</family></prefer></alias>
</fontconfig>
XML
export FONTCONFIG_FILE="$work/fonts.conf"

export DISPLAY=:97 MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$work/eventlog" ODBCINI="$PWD/ZendaFen/src/odbc.ini"
dotnet test PELLETO.slnx --no-build
