#!/usr/bin/env bash
# The test command: installs and starts MariaDB where needed, makes the test database and user,
# then builds and runs the tests.
set -e
cd "$(dirname "$0")/.."
if ! command -v mysqld_safe >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld
  chown mysql:mysql /run/mysqld
  # A server killed with its machine leaves its pid file behind, and mysqld_safe then will not start.
  rm -f /run/mysqld/mysqld.pid
  setsid mysqld_safe --skip-syslog --log-error=/tmp/mariadb.err </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysqladmin ping || { tail -20 /tmp/mariadb.err; exit 1; }
mysql -e "CREATE DATABASE IF NOT EXISTS pos_test;
  CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
  GRANT ALL ON pos_test.* TO 'pos'@'127.0.0.1';"
dotnet test tests
