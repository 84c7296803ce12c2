#!/usr/bin/env bash
# Stand-in servers for Estado de caja, safe to run again: installs what is missing from Debian's
# packages, starts PostgreSQL (engine of the SQL Server stand-in) and MariaDB (the MySQL servers)
# on 127.0.0.1, and creates the login of src/App.config and the databases with their schemas.
set -euo pipefail
cd "$(dirname "$0")/.."
login=estadocaja
export PGPASSWORD=$login

if ! command -v pg_ctlcluster >/dev/null || ! command -v mariadbd >/dev/null || ! command -v mariadb-tzinfo-to-sql >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql mariadb-server tzdata >/dev/null
fi

# PostgreSQL: Debian's cluster, which pg_ctlcluster runs as the postgres user.
ver=$(ls /usr/lib/postgresql | sort -n | tail -n 1)
pg_lsclusters -h | grep -q "^$ver main " || pg_createcluster "$ver" main >/dev/null
echo "listen_addresses = '127.0.0.1'" > "/etc/postgresql/$ver/main/conf.d/estadocaja.conf"
pg_ctlcluster "$ver" main status >/dev/null 2>&1 || pg_ctlcluster "$ver" main start
pg() { runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -tA "$@"; }
[ "$(pg -c "SELECT 1 FROM pg_roles WHERE rolname = '$login'")" = 1 ] || pg -c "CREATE ROLE $login LOGIN PASSWORD '$login'"
for db in dratetor saga; do
    [ "$(pg -c "SELECT 1 FROM pg_database WHERE datname = '$db'")" = 1 ] && continue
    pg -c "CREATE DATABASE $db OWNER $login"
    schema=stubs/$db.sql; [ $db = dratetor ] && schema=src/dratetor.sql
    psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U $login -d $db -f stubs/tsql.sql -f "$schema"
done

# MariaDB: Debian's server, bound to 127.0.0.1 only.
printf '[mysqld]\nbind-address = 127.0.0.1\n' > /etc/mysql/mariadb.conf.d/60-estadocaja.cnf
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
[ "$(mariadb -N -e "SELECT CONVERT_TZ(NOW(), 'UTC', 'Europe/Madrid') IS NOT NULL")" = 1 ] ||
    mariadb-tzinfo-to-sql /usr/share/zoneinfo 2>/dev/null | mariadb mysql
mariadb -e "DROP USER IF EXISTS ''@'localhost'; DROP USER IF EXISTS ''@'$(hostname)';
    CREATE USER IF NOT EXISTS '$login'@'%' IDENTIFIED BY '$login';
    GRANT ALL ON parkapp.* TO '$login'@'%'; GRANT ALL ON \`3access\`.* TO '$login'@'%';"
for db in parkapp 3access; do
    [ -n "$(mariadb -N -e "SHOW DATABASES LIKE '$db'")" ] && continue
    mariadb -e "CREATE DATABASE \`$db\`"
    mariadb "$db" < "stubs/$db.sql"
done
