#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:8080/ (MariaDB, the licence-server stand-in,
# fastcgi-mono-server4 and nginx, all on 127.0.0.1) and stays in the foreground
# until Ctrl-C or SIGTERM, then stops what it started. Logs are under .run/.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
SITE=$ROOT/App
ME=$(id -un)
mkdir -p "$RUN/nginx"

# Packages: install what is missing, without letting their own services start.
missing=()
for p in mono-complete mono-fastcgi-server4 nginx-light mariadb-server curl; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q 'install ok installed' || missing+=("$p")
done
if [ ${#missing[@]} -gt 0 ]; then
  own_policy=
  if [ ! -e /usr/sbin/policy-rc.d ]; then
    printf '#!/bin/sh\nexit 101\n' > /usr/sbin/policy-rc.d && chmod +x /usr/sbin/policy-rc.d && own_policy=1
  fi
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
  if [ -n "$own_policy" ]; then rm -f /usr/sbin/policy-rc.d; fi
fi

dotnet build "$ROOT/Backend.slnx" -nologo -clp:ErrorsOnly

PIDS=()
stop() {
  trap - EXIT INT TERM
  for ((i = ${#PIDS[@]} - 1; i >= 0; i--)); do kill "${PIDS[i]}" 2>/dev/null || true; done
  wait || true
}
trap stop EXIT
trap 'exit 130' INT
trap 'exit 143' TERM

# MariaDB: data under .run/mariadb; the database is dropped and made anew at every start.
SOCK=$RUN/mysqld.sock
if [ ! -d "$RUN/mariadb/mysql" ]; then
  mariadb-install-db --no-defaults --datadir="$RUN/mariadb" --user="$ME" --skip-test-db > "$RUN/mariadb-install.log" 2>&1
fi
mariadbd --no-defaults --datadir="$RUN/mariadb" --bind-address=127.0.0.1 --port=3306 --socket="$SOCK" \
  --pid-file="$RUN/mariadb.pid" --log-error="$RUN/mariadb.log" --user="$ME" &
PIDS+=($!)
for _ in $(seq 60); do
  mariadb-admin --no-defaults --socket="$SOCK" -u "$ME" ping > /dev/null 2>&1 && break
  sleep 1
done
mariadb --no-defaults --socket="$SOCK" -u "$ME" <<'SQL'
DROP DATABASE IF EXISTS backend;
CREATE DATABASE backend CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'backend'@'localhost' IDENTIFIED BY 'backend';
CREATE USER IF NOT EXISTS 'backend'@'127.0.0.1' IDENTIFIED BY 'backend';
GRANT ALL ON backend.* TO 'backend'@'localhost', 'backend'@'127.0.0.1';
SQL
if [ -f "$SITE/App_Data/schema.sql" ]; then
  mariadb --no-defaults --socket="$SOCK" -u "$ME" backend < "$SITE/App_Data/schema.sql"
else
  echo "no $SITE/App_Data/schema.sql: database left empty" >&2
fi

# Stand-in for the vendor's licence server: refuses every request.
mono "$ROOT/stubs/LicenseServer/bin/Debug/LicenseServer.exe" http://127.0.0.1:8090/ > "$RUN/license-server.log" 2>&1 &
PIDS+=($!)

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 \
  /logfile="$RUN/fastcgi.log" /loglevels=Standard > "$RUN/fastcgi.out" 2>&1 &
PIDS+=($!)

sed "s|@SITE_ROOT@|$SITE|" "$ROOT/conf/nginx.conf" > "$RUN/nginx/nginx.conf"
nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx/" -e "$RUN/nginx/error.log" -g 'daemon off;' &
PIDS+=($!)

echo "site on http://127.0.0.1:8080/"
wait -n
echo "a service stopped; stopping the others (logs under $RUN)" >&2
exit 1
