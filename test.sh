#!/usr/bin/env bash
# Builds every project and runs all tests. It starts what the tests need and stops it after:
# MariaDB on loopback with part 002's licence database and a user for the tests' own rows, and
# the stand-in licence web site.
set -eu
cd "$(dirname "$0")"
dotnet build AttributeAnalysis.sln
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
mariadb-install-db --skip-test-db --user=root --datadir="$run/db" > "$run/install.log"
mariadbd --user=root --datadir="$run/db" --socket="$run/sock" --bind-address=127.0.0.1 --port=3306 > "$run/mariadb.log" 2>&1 &
for i in $(seq 60); do mariadb -uroot -S "$run/sock" -e 'SELECT 1' > /dev/null 2>&1 && break; sleep 1; done
mariadb -uroot -S "$run/sock" < AttributeAnalysis.SelteRen/sql/SelteRen_License.sql
mariadb -uroot -S "$run/sock" -e "CREATE USER 'SelteRenTests'@'%' IDENTIFIED BY 'SelteRenTests';
  GRANT SELECT, INSERT, DELETE ON SelteRen_License.* TO 'SelteRenTests'@'%';"
mono stubs/LicenseWebSite/bin/Debug/net48/LicenseWebSite.exe http://127.0.0.1:8765/ > "$run/website.log" &
export SELTEREN_LICENSE_SERVER=127.0.0.1 SELTEREN_LICENSE_WEBSITE=http://127.0.0.1:8765/
dotnet test AttributeAnalysis.sln --no-build
