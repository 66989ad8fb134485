#!/usr/bin/env bash
# ./run.sh test: installs what is missing, starts MariaDB on 127.0.0.1, loads db/tcma.sql, builds and runs the tests.
# ./run.sh example: the same set-up, then runs the example.
set -euo pipefail
cd "$(dirname "$0")"
if ! dpkg -s mono-devel xvfb xauth mariadb-server >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel xvfb xauth mariadb-server >/dev/null
fi
if ! mariadb-admin ping --silent 2>/dev/null; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  nohup mariadbd --user=mysql --bind-address=127.0.0.1 >/tmp/mariadbd.log 2>&1 &
  for _ in $(seq 60); do mariadb-admin ping --silent 2>/dev/null && break; sleep 1; done
fi
mariadb < db/tcma.sql
mariadb -e "CREATE USER IF NOT EXISTS 'tcma'@'%' IDENTIFIED BY 'tcma'; GRANT ALL ON tcma.* TO 'tcma'@'%';"
case "${1:-test}" in
  test)
    dotnet build tests/Tests.vbproj -nologo -v q
    packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
    xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -parallel none ;;
  example)
    dotnet build example/Example.vbproj -nologo -v q
    mono example/bin/Debug/net48/Example.exe ;;
esac
