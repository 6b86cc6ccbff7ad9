#!/usr/bin/env bash
# Starts what the suite's programs and tests need, each only if it is not already running, all on 127.0.0.1:
# MariaDB (own data folder in .run/), the SQL Server stand-in (stubs/SqlServerStandIn, TDS on 1433; it makes database
# Ixmenex and applies 003_DAL/src/Schema.sql to it while it has no tables), the SMTP server and the HTTP stand-ins.
# Run data and logs go to $RUN (default .run/, gitignored). Running it again changes nothing that already runs.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=${RUN:-$PWD/.run}
mkdir -p "$RUN"
listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_port() { for _ in $(seq 1 60); do listening "$1" && return 0; sleep 1; done; echo "$2 did not start on port $1, see $RUN" >&2; exit 1; }
# Builds stubs/NAME when its exe is missing or older than its sources.
build_standin() {
  local exe=stubs/$1/bin/Debug/net48/$1.exe
  if [ ! -f $exe ] || [ -n "$(find stubs/$1 -name '*.cs' -newer $exe)" ]; then
    dotnet build stubs/$1 > "$RUN/$1-build.log" 2>&1 || { grep -E ' error ' "$RUN/$1-build.log" >&2; exit 1; }
  fi
}

# MariaDB: port 3307 (not the default, to keep clear of a system MariaDB), MSSQL mode, case-insensitive table names.
DB_PORT=3307
if ! listening $DB_PORT; then
  if [ ! -d "$RUN/mariadb/mysql" ]; then
    mariadb-install-db --no-defaults --datadir="$RUN/mariadb" --user=root --auth-root-authentication-method=normal \
      --skip-test-db --lower-case-table-names=1 > "$RUN/mariadb-install.log" 2>&1
  fi
  nohup mariadbd --no-defaults --datadir="$RUN/mariadb" --socket="$RUN/mariadb.sock" --pid-file="$RUN/mariadb.pid" \
    --bind-address=127.0.0.1 --port=$DB_PORT --user=root --skip-name-resolve --sql-mode=MSSQL --lower-case-table-names=1 \
    --transaction-isolation=READ-COMMITTED \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci --max-allowed-packet=256M \
    --log-error="$RUN/mariadb.err" > /dev/null 2>&1 &
  wait_port $DB_PORT MariaDB
fi

# SQL Server stand-in on 1433, built when its sources are newer than its exe.
SS_EXE=stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe
SS_ARGS=(--mysql "Server=127.0.0.1;Port=$DB_PORT;User ID=root")
[ -f $SS_EXE ] && listening 1433 || build_standin SqlServerStandIn
if ! listening 1433; then
  nohup mono $SS_EXE "${SS_ARGS[@]}" --port 1433 > "$RUN/sqlserver-standin.log" 2>&1 &
  wait_port 1433 "SQL Server stand-in"
fi
# Database Ixmenex: made if missing; while it has no tables, 003_DAL/src/Schema.sql is applied through the stand-in's
# translator. To apply a changed schema: mariadb -h127.0.0.1 -P3307 -uroot -e 'DROP DATABASE Ixmenex', then run this again.
mono $SS_EXE "${SS_ARGS[@]}" --create-db Ixmenex --apply "$ROOT/003_DAL/src/Schema.sql"

# SMTP server: Debian's python3-aiosmtpd, so Debian's python3 (not one earlier on PATH); prints received mail to its log.
if ! listening 2525; then
  nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 > "$RUN/smtp.log" 2>&1 &
  wait_port 2525 "SMTP server"
fi

# Rendavio API stand-in on 8087, key demo-key (user "Demo User"); what it receives goes to $RUN/rendavio-received.log.
if ! listening 8087; then
  build_standin RendavioStandIn
  nohup mono stubs/RendavioStandIn/bin/Debug/net48/RendavioStandIn.exe --port 8087 --key "demo-key=Demo User" --log "$RUN/rendavio-received.log" > "$RUN/rendavio-standin.log" 2>&1 &
  wait_port 8087 "Rendavio stand-in"
fi

# SES notification queue stand-in on 8088; it serves the queue in $RUN/ses-queue.json (runs write items there; missing = empty).
if ! listening 8088; then
  build_standin SesStandIn
  nohup mono stubs/SesStandIn/bin/Debug/net48/SesStandIn.exe --port 8088 --queue "$RUN/ses-queue.json" > "$RUN/ses-standin.log" 2>&1 &
  wait_port 8088 "SES stand-in"
fi

# The data storage folder that the SystemSettings row names, with the subfolders the suite checks.
for d in DICOM Documents Images Sounds SystemImages Templates Updates; do mkdir -p "/tmp/IxmenexData/$d"; done
