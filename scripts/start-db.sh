#!/usr/bin/env bash
# Installs MariaDB where it is missing, starts it on 127.0.0.1:3307 with its own data folder,
# and loads src/schema.sql into the database ralvaria_alerts (user ralvaria, password ralvaria).
# The server's pid is written to $DB_DIR/mariadbd.pid.
set -euo pipefail
cd "$(dirname "$0")/.."
DB_DIR=${DB_DIR:-/tmp/ralvaria-alerts-db}
if ! command -v mariadbd >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
if [ ! -d "$DB_DIR/data/mysql" ]; then
    mkdir -p "$DB_DIR"
    mariadb-install-db --user=root --datadir="$DB_DIR/data" --auth-root-authentication-method=socket >/dev/null
fi
mariadbd --no-defaults --user=root --datadir="$DB_DIR/data" --bind-address=127.0.0.1 --port=3307 \
    --socket="$DB_DIR/mariadbd.sock" --pid-file="$DB_DIR/mariadbd.pid" >"$DB_DIR/mariadbd.log" 2>&1 &
for _ in $(seq 60); do
    mariadb-admin --socket="$DB_DIR/mariadbd.sock" ping >/dev/null 2>&1 && break
    sleep 1
done
mariadb --socket="$DB_DIR/mariadbd.sock" <<SQL
CREATE DATABASE IF NOT EXISTS ralvaria_alerts;
CREATE USER IF NOT EXISTS 'ralvaria'@'127.0.0.1' IDENTIFIED BY 'ralvaria';
GRANT ALL ON ralvaria_alerts.* TO 'ralvaria'@'127.0.0.1';
SQL
mariadb --socket="$DB_DIR/mariadbd.sock" ralvaria_alerts <src/schema.sql
