#!/usr/bin/env bash
# Installs MariaDB where it is missing, starts it and creates the database and user the tests use.
set -euo pipefail
if ! command -v mariadbd >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
service mariadb start >/dev/null
mariadb -e "CREATE DATABASE IF NOT EXISTS history_report;
CREATE USER IF NOT EXISTS 'history'@'localhost' IDENTIFIED BY 'history';
GRANT ALL PRIVILEGES ON history_report.* TO 'history'@'localhost';"
