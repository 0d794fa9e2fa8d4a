#!/usr/bin/env bash
# Builds everything (CatObjects.sln) and runs every test project under Mono with xunit's console
# runner, started from the test's own folder (the program looks for its schema beside the running
# executable); ends with one line "N passed, N failed" and a non-zero exit when a test or the build
# fails. The tables (TablasSigeca.sql) are served by a throw-away PostgreSQL cluster on a free port,
# run as the user postgres when this runs as root and stopped at the end; the tests run with a HOME
# of their own, whose Mono registry holds only the setting TablasSigeca pointing at that cluster,
# and with a stand-in xdg-open first on PATH, so that no document the program opens starts a browser.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build CatObjects.sln -nologo -v q
RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472"
pg="$(mktemp -d)"; port=$(python3 -c 'import socket; s=socket.socket(); s.bind(("localhost", 0)); print(s.getsockname()[1])')
como() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
[ "$(id -u)" != 0 ] || chown postgres "$pg"
como /usr/lib/postgresql/15/bin/initdb -D "$pg/datos" -A trust -U postgres -E UTF8 --no-locale -N >/dev/null
como /usr/lib/postgresql/15/bin/pg_ctl -D "$pg/datos" -l "$pg/log" -w -o "-p $port -k $pg -c listen_addresses=localhost" start >/dev/null
trap 'como /usr/lib/postgresql/15/bin/pg_ctl -D "$pg/datos" -m fast stop >/dev/null; rm -rf "$pg"' EXIT
PGCLIENTENCODING=UTF8 PGOPTIONS="-c client_min_messages=warning" psql -q -v ON_ERROR_STOP=1 -h localhost -p "$port" -U postgres -f 002_ValidaCU1/src/TablasSigeca.sql
reg="$pg/home/.mono/registry/CurrentUser/software/vb and vba program settings/sigca/settings"
mkdir -p "$reg"
echo "<values><value name=\"TablasSigeca\" type=\"string\">Driver={PostgreSQL Unicode};Server=localhost;Port=$port;Database=postgres;Uid=postgres</value></values>" >"$reg/values.xml"
mkdir "$pg/bin" && printf '#!/bin/sh\nexit 0\n' >"$pg/bin/xdg-open" && chmod +x "$pg/bin/xdg-open"
passed=0; failed=0; rc=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  dir="$(dirname "$dll")"; out="$(mktemp)"
  cp "$RUNNER"/xunit.* "$dir"/
  (cd "$dir" && HOME="$pg/home" PATH="$pg/bin:$PATH" xvfb-run -a mono xunit.console.exe "$(basename "$dll")" -noappdomain) | tee "$out" || rc=1
  t=$(grep -oE 'Total: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  f=$(grep -oE 'Failed: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  s=$(grep -oE 'Skipped: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  e=$(grep -oE 'Errors: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ] && [ "$rc" -eq 0 ]
