#!/usr/bin/env bash
# Installs what is missing, builds the program and its tests, starts the program on a fresh database and runs the tests
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
need=""
for pair in mono:mono-devel fastcgi-mono-server4:mono-fastcgi-server4 nginx:nginx-light mariadbd:mariadb-server curl:curl; do
  command -v "${pair%%:*}" >/dev/null || need="$need ${pair#*:}"
done
if [ -n "$need" ]; then apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null; fi

dotnet build "$top/src/App.vbproj" -nologo -v q
dotnet build "$top/tests/Tests.vbproj" -nologo -v q
(mysqladmin ping >/dev/null 2>&1 || service mariadb start) >/dev/null
mysql -e "DROP DATABASE IF EXISTS inventory"
bash "$top/scripts/start.sh"

export MONO_IOMAP=all
set +e
mono "$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" "$top/tests/bin/Tests.dll" | tee /tmp/inventory-tests.log
rc=${PIPESTATUS[0]}
grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*" /tmp/inventory-tests.log | awk -F'[:,] *' '{print "tests: " $2-$4-$6 " passed, " $4+$6 " failed"}'
exit $rc
