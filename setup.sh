#!/bin/bash
# Installs and starts what IntraSell API needs, then builds it and runs the tests or starts the program.
#   bash setup.sh test    build and run the tests
#   bash setup.sh start   build and start the program (under Xvfb when there is no display)
# PIDs of the services this script starts are appended to $INTRASELL_PIDS when it is set.
set -e
cd "$(dirname "$0")"
DB=/var/tmp/intrasell-mariadb
pkgs="mono-complete mariadb-server mosquitto mosquitto-clients libmosquitto1 xvfb xdg-utils"
if ! dpkg -s $pkgs >/dev/null 2>&1; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $pkgs >/dev/null
fi
if ! mariadb-admin --socket=$DB/mysqld.sock ping >/dev/null 2>&1; then
  [ -d $DB/mysql ] || mariadb-install-db --user=root --datadir=$DB >/dev/null
  mariadbd --user=root --datadir=$DB --socket=$DB/mysqld.sock --port=3306 --bind-address=127.0.0.1 \
    --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS --pid-file=$DB/mysqld.pid >$DB/mysqld.log 2>&1 &
  echo $! >>"${INTRASELL_PIDS:-/dev/null}"
  for i in $(seq 30); do mariadb-admin --socket=$DB/mysqld.sock ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb --socket=$DB/mysqld.sock -e "CREATE DATABASE IF NOT EXISTS intrasell CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS intrasell@localhost IDENTIFIED BY 'intrasell'; CREATE USER IF NOT EXISTS intrasell@'127.0.0.1' IDENTIFIED BY 'intrasell';
  GRANT ALL ON intrasell.* TO intrasell@localhost; GRANT ALL ON intrasell.* TO intrasell@'127.0.0.1';"
mariadb --socket=$DB/mysqld.sock intrasell <IntraSell_EF/schema.sql
if ! (exec 3<>/dev/tcp/127.0.0.1/1883) 2>/dev/null; then
  mosquitto -p 1883 >/var/tmp/intrasell-mosquitto.log 2>&1 &
  echo $! >>"${INTRASELL_PIDS:-/dev/null}"
  for i in $(seq 20); do (exec 3<>/dev/tcp/127.0.0.1/1883) 2>/dev/null && break; sleep 0.5; done
fi
export MONO_IOMAP=all
case "$1" in
  test)
    dotnet build tests/IntraSell.Tests.vbproj -v q -nologo
    xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe tests/bin/Debug/net48/IntraSell.Tests.dll ;;
  start)
    dotnet build src/IntraSellAPI.vbproj -v q -nologo
    cd src/bin/Debug/net48
    if [ -n "$DISPLAY" ]; then mono IntraSell_API.exe; else xvfb-run -a mono IntraSell_API.exe; fi ;;
esac
