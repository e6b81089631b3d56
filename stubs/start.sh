#!/usr/bin/env bash
# Starts the stand-ins (README, "Stand-ins"): PostgreSQL in a data folder of its own (socket /tmp,
# port 5439), the SQL Server stand-in (TDS on 127.0.0.1:14330) and the DUI web service stand-in
# (http://localhost:5081/, records from $DUI_CSV). Loads src/BaseDatos/*.sql and compat.sql.
# Safe to run twice: what already runs is left alone.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$here")
pgdata=${PGDATA_DUI:-/tmp/importardui-pg}
csv=${DUI_CSV:-$here/DUI/kardex.csv}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
abierto() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

if ! "$pgbin/pg_isready" -q -h /tmp -p 5439; then
  if [ ! -s "$pgdata/PG_VERSION" ]; then
    mkdir -p "$pgdata" && chown postgres "$pgdata"
    su postgres -c "'$pgbin/initdb' -D '$pgdata' -A trust -U postgres" > /dev/null
  fi
  su postgres -c "'$pgbin/pg_ctl' -D '$pgdata' -o \"-p 5439 -k /tmp -c listen_addresses=''\" -l '$pgdata/log' -w start" > /dev/null
fi
psql="env PGOPTIONS=-cclient_min_messages=warning psql -h /tmp -p 5439 -U postgres -v ON_ERROR_STOP=1 -q"
$psql -d postgres -tAc "select 1 from pg_database where datname = 'importardui'" | grep -q 1 \
  || $psql -d postgres -c "create database importardui"
for f in "$top"/src/BaseDatos/*.sql "$here/SqlServer/compat.sql"; do
  $psql -d importardui -f "$f" > /dev/null
done

for s in SqlServer DUI; do
  dotnet build -nologo -v q -clp:ErrorsOnly "$here/$s/$s.vbproj" -o "/tmp/importardui-$s" > /dev/null
done
if ! abierto 14330; then
  nohup dotnet "/tmp/importardui-SqlServer/SqlServer.dll" 14330 "Host=/tmp;Port=5439;Username=postgres;Database=importardui" > /tmp/importardui-sqlserver.log 2>&1 &
fi
if ! abierto 5081; then
  nohup dotnet "/tmp/importardui-DUI/DUI.dll" 5081 "$csv" > /tmp/importardui-dui.log 2>&1 &
fi
for p in 14330 5081; do
  for _ in $(seq 1 60); do abierto $p && break; sleep 0.5; done
  abierto $p || { echo "stand-in on port $p did not start" >&2; exit 1; }
done
