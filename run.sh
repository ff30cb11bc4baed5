#!/usr/bin/env bash
# Builds BrateBex and runs it on this machine against the stand-ins in stubs/:
#   bash run.sh test                 installs what is missing, starts the server, runs the tests
#   bash run.sh example Name=Value   the same, then starts the example with those settings
set -euo pipefail
cd "$(dirname "$0")"
DB=bratebex   # database, user and password of the stand-in server

missing=""
for package in mono-devel libmono-system-windows-forms4.0-cil xvfb xauth mariadb-server; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
mysqladmin ping >/dev/null 2>&1 || service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS $DB;
    CREATE USER IF NOT EXISTS '$DB'@'localhost' IDENTIFIED BY '$DB';
    GRANT ALL ON $DB.* TO '$DB'@'localhost';"
mysql "$DB" < stubs/server.sql
export MONO_IOMAP=all

case "${1:-}" in
test)
    dotnet build tests/Tests.vbproj -v q -nologo
    packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
    status=0
    xvfb-run -a mono "$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" \
        tests/bin/Debug/net48/Tests.dll --noresult | tee /tmp/bratebex-tests.log || status=$?
    grep -o 'Passed: [0-9]*, Failed: [0-9]*' /tmp/bratebex-tests.log | tail -1 | sed 's/Passed: \([0-9]*\), Failed: \([0-9]*\)/\1 passed, \2 failed/'
    exit $status
    ;;
example)
    shift
    mysql "$DB" < stubs/sample.sql
    dotnet build example/Example.vbproj -v q -nologo
    if [ -n "${DISPLAY:-}" ]; then
        mono example/bin/Debug/net48/Example.exe "$@"
    else
        xvfb-run -a mono example/bin/Debug/net48/Example.exe "$@"
    fi
    ;;
*)
    echo "usage: bash run.sh test | bash run.sh example Name=Value ..." >&2
    exit 2
    ;;
esac
