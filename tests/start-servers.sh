#!/bin/sh
# Starts the servers that the tests use, inside the test namespace (tests/run.sh runs this there):
# MariaDB on 127.0.0.1:3306 only, its data under /tmp, user root with no password. Does nothing
# when the server already answers; the data folder is made once and kept.
d=/tmp/suite-mariadb
up() { mariadb-admin --protocol=tcp -h127.0.0.1 -P3306 -uroot ping >/dev/null 2>&1; }
up && exit 0
command -v mariadbd >/dev/null || exit 0
mkdir -p $d
[ -d $d/data/mysql ] || mariadb-install-db --user=root --datadir=$d/data --auth-root-authentication-method=normal >$d/install.log 2>&1 || exit 1
mariadbd --user=root --datadir=$d/data --bind-address=127.0.0.1 --port=3306 --socket=$d/mysqld.sock \
  --pid-file=$d/mysqld.pid --log-error=$d/error.log </dev/null >/dev/null 2>&1 &
for i in $(seq 60); do up && exit 0; sleep 0.5; done
echo "start-servers: MariaDB did not start (see $d/error.log)" >&2
exit 1
