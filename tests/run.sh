#!/usr/bin/env bash
# Builds everything and runs every test from a clean checkout: starts MariaDB and Xvfb when they
# aren't running, creates the test database and user from the schema, then runs dotnet test with
# CAP_SYS_ADMIN dropped (so that a serial port opened by the program is exclusive, as on Windows).
set -euo pipefail
cd "$(dirname "$0")/.."

if ! mysqladmin ping --silent 2>/dev/null; then
  (mysqld_safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql <<'SQL'
DROP DATABASE IF EXISTS tlogm_test;
CREATE DATABASE tlogm_test;
CREATE USER IF NOT EXISTS 'tlogm'@'localhost' IDENTIFIED BY 'tlogm';
GRANT ALL ON tlogm_test.* TO 'tlogm'@'localhost';
SQL
mysql tlogm_test < TlogmBizLogic/src/TlogmData/Tlogm.sql

if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  if ! pgrep -x Xvfb >/dev/null; then
    rm -f /tmp/.X99-lock /tmp/.X11-unix/X99
    (Xvfb :99 >/dev/null 2>&1 &)
  fi
fi
export MONO_IOMAP=all

dotnet build TLogm.sln
setpriv --bounding-set -sys_admin --inh-caps -sys_admin dotnet test TLogm.sln --no-build
