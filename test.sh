#!/usr/bin/env bash
# The test command: installs what is missing, starts MariaDB, creates the test account, builds both
# libraries and runs their xunit tests under Mono. Exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
missing=""
for package in mono-complete mariadb-server xvfb xauth libsqlcipher0; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi
mysqladmin ping >/dev/null 2>&1 || service mariadb start
TMYSQL_USER=${TMYSQL_USER:-tmysql}
TMYSQL_PASSWORD=${TMYSQL_PASSWORD:-tmysql-pass}
mysql -uroot <<SQL
CREATE USER IF NOT EXISTS '$TMYSQL_USER'@'localhost' IDENTIFIED BY '$TMYSQL_PASSWORD';
GRANT ALL PRIVILEGES ON *.* TO '$TMYSQL_USER'@'localhost' WITH GRANT OPTION;
SQL
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
status=0
for tests in 001_TMySQL/tests 002_TSQLite/tests; do
  dotnet build "$tests" -nologo -v q
  xvfb-run -a mono "$runner" "$tests"/bin/Debug/net48/*.Tests.dll -parallel none | tee -a "$log" || status=1
done
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" |
  awk '{t += $1; e += $2; f += $3; s += $4} END {print t - e - f - s " passed, " e + f " failed, " s " skipped"}'
rm -f "$log"
exit $status
