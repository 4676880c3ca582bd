#!/bin/sh
# Starts the servers the tests use, inside the tests' own namespaces (tests/run.sh calls it):
# MariaDB on 127.0.0.1:3306, user root without a password, its data under /tmp. Runs again
# harmlessly when the server answers already.
d=/tmp/tests-mariadb
ping() { mariadb-admin --no-defaults -S "$d/sock" -uroot ping >/dev/null 2>&1; }
ping && exit 0
mkdir -p "$d"
[ -d "$d/data/mysql" ] || mariadb-install-db --no-defaults --datadir="$d/data" --user=root \
  --auth-root-authentication-method=normal >"$d/install.log" 2>&1 || exit 1
mariadbd --no-defaults --datadir="$d/data" --socket="$d/sock" --pid-file="$d/pid" \
  --bind-address=127.0.0.1 --port=3306 --user=root >"$d/server.log" 2>&1 &
for i in $(seq 30); do ping && exit 0; sleep 1; done
exit 1
