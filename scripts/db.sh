#!/usr/bin/env bash
# Starts (or stops) the database on 127.0.0.1: PostgreSQL 15 (Debian cluster 15/main, port 5432) with the
# role and database "formmaster", the database script loaded once (the data is kept between starts), and the
# SQL Server stand-in (stubs/SqlServer) that the module's SqlClient talks to. "stop" stops the stand-in and
# leaves PostgreSQL running.
# Usage: bash scripts/db.sh start|stop
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
exe=stubs/SqlServer/bin/Debug/net48/SqlServer.exe
script=002_VelsaLiaFormMasterData/src/FormMaster.sql
port=$(sed -n 's/.*key="Port" value="\([0-9]*\)".*/\1/p' stubs/SqlServer/App.config)
mkdir -p run

stop_standin() {
  if [ -f run/sqlserver.pid ]; then
    kill "$(cat run/sqlserver.pid)" 2>/dev/null
    rm -f run/sqlserver.pid
  fi
}

case ${1:-start} in
start)
  pg_lsclusters -h | grep -q '^15 *main ' || pg_createcluster 15 main || exit 1
  pg_lsclusters -h | grep -q '^15 *main .* online' || pg_ctlcluster 15 main start || exit 1
  for i in $(seq 30); do pg_isready -q -h 127.0.0.1 -p 5432 && break; sleep 1; done
  runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -c "DO \$\$ BEGIN
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'formmaster') THEN
      CREATE ROLE formmaster LOGIN PASSWORD 'formmaster';
    END IF; END \$\$;" || exit 1
  runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'formmaster'" | grep -q 1 \
    || runuser -u postgres -- createdb -O formmaster formmaster || exit 1
  # The script drops and makes every table: it is loaded only into a database without the module's tables.
  export PGPASSWORD=formmaster
  if [ -f "$script" ] && ! psql -h 127.0.0.1 -p 5432 -U formmaster -d formmaster -tAc \
      "SELECT to_regclass('pelnerel_form')" | grep -q .; then
    psql -q -h 127.0.0.1 -p 5432 -U formmaster -d formmaster -v ON_ERROR_STOP=1 \
      -f "$script" >run/db-load.log 2>&1 || { cat run/db-load.log; echo "db.sh: loading $script failed"; exit 1; }
  fi
  [ -f "$exe" ] || { echo "db.sh: $exe is not built (dotnet build VelsaLia.slnx)"; exit 1; }
  stop_standin
  setsid mono "$exe" </dev/null >run/sqlserver.log 2>&1 &
  echo $! >run/sqlserver.pid
  for i in $(seq 60); do
    (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && { echo "SQL Server stand-in on 127.0.0.1:$port"; exit 0; }
    sleep 0.5
  done
  cat run/sqlserver.log; echo "db.sh: the stand-in did not start"; exit 1
  ;;
stop)
  stop_standin
  ;;
*)
  echo "usage: bash scripts/db.sh start|stop"; exit 2
  ;;
esac
