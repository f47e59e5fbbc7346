#!/usr/bin/env bash
# Installs Debian's MariaDB where missing, starts it detached where it is not running (its output in mariadb.log),
# makes the database pos and its user pos, and loads src/schema.sql into it.
set -e
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
if ! mysqladmin ping --silent &>/dev/null; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  nohup mysqld_safe >mariadb.log 2>&1 </dev/null &
  for i in $(seq 60); do mysqladmin ping --silent &>/dev/null && break; sleep 1; done
fi
mysql -e "CREATE DATABASE IF NOT EXISTS pos; CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
          GRANT ALL ON pos.* TO 'pos'@'localhost';"
mysql pos <src/schema.sql
