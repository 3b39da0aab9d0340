#!/usr/bin/env bash
# Starts a private MariaDB for the programs and their tests: scripts/db.sh DIR PORT [PASSWORD]
# Prints nothing on success; the server's pid is in DIR/m.pid. Stop it with: kill "$(cat DIR/m.pid)".
set -eu
dir=$1; port=$2; pass=${3:-}
mkdir -p "$dir"
if [ ! -d "$dir/data/mysql" ]; then
  mariadb-install-db --no-defaults --user=root --datadir="$dir/data" --auth-root-authentication-method=normal --skip-test-db >"$dir/install.log" 2>&1
  fresh=1
fi
mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$dir/s.sock" --pid-file="$dir/m.pid" \
  --bind-address=127.0.0.1 --port="$port" --skip-name-resolve \
  --character-set-server=utf8mb4 --collation-server=utf8mb4_unicode_ci --log-error="$dir/err.log" >/dev/null 2>&1 &
for i in $(seq 1 100); do
  mariadb --socket="$dir/s.sock" -uroot ${pass:+-p"$pass"} -e 'SELECT 1' >/dev/null 2>&1 && break
  mariadb --socket="$dir/s.sock" -uroot -e 'SELECT 1' >/dev/null 2>&1 && break
  sleep 0.2
done
if [ "${fresh:-0}" = 1 ]; then
  mariadb --socket="$dir/s.sock" -uroot -e "CREATE USER IF NOT EXISTS 'root'@'127.0.0.1' IDENTIFIED BY '$pass'; GRANT ALL ON *.* TO 'root'@'127.0.0.1' WITH GRANT OPTION; ALTER USER 'root'@'localhost' IDENTIFIED BY '$pass'; FLUSH PRIVILEGES;"
fi
