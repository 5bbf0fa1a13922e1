#!/usr/bin/env bash
# Installs what the build and the tests need when it is missing (Mono with Windows Forms, Xvfb,
# MariaDB), starts MariaDB on localhost and makes the test database and user.
set -euo pipefail
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb)
command -v xauth >/dev/null || need+=(xauth)
[ -x /usr/sbin/mariadbd ] || need+=(mariadb-server)
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS idxmem_test;
CREATE USER IF NOT EXISTS 'idxmem'@'localhost' IDENTIFIED BY 'idxmem';
GRANT ALL ON idxmem_test.* TO 'idxmem'@'localhost';
SQL
