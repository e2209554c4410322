#!/usr/bin/env bash
# Starts the stand-ins the tests and the example scripts need, each bound to 127.0.0.1 only,
# and waits until each answers. Run after `dotnet build Backend.sln`. Each section starts its
# stand-in only once that stand-in is in the tree.
set -euo pipefail
cd "$(dirname "$0")"
LOGS=/tmp/backend-stubs
mkdir -p "$LOGS"

wait_port() { # port name
  for _ in $(seq 1 120); do
    if (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null; then echo "$2 answers on 127.0.0.1:$1"; return 0; fi
    sleep 0.5
  done
  echo "$2 did not answer on 127.0.0.1:$1" >&2; return 1
}

# --- PostgreSQL and the SQL Server stand-in (stubs/SqlServer, port 14330) ---
PGBIN=/usr/lib/postgresql/15/bin PGDATA=/tmp/backend-pg PGPORT=15432
if [ -d SqlServer/bin/Debug/net10.0 ]; then
  if ! (exec 3<>/dev/tcp/127.0.0.1/$PGPORT) 2>/dev/null; then
    rm -rf "$PGDATA"; install -d -o postgres "$PGDATA"
    su postgres -s /bin/sh -c "$PGBIN/initdb -D $PGDATA -U postgres --auth=trust -E UTF8 --locale=C.UTF-8" >"$LOGS/initdb.log"
    touch "$LOGS/postgres.log"; chown postgres "$LOGS/postgres.log"
    su postgres -s /bin/sh -c "$PGBIN/pg_ctl -D $PGDATA -l $LOGS/postgres.log -o '-c listen_addresses=127.0.0.1 -p $PGPORT -k $PGDATA' start" >/dev/null
  fi
  wait_port $PGPORT PostgreSQL
  if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
    nohup dotnet SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 "Host=127.0.0.1;Port=$PGPORT;Username=postgres" "$PWD/../db" "$PWD/../examples" >"$LOGS/sqlserver.log" 2>&1 &
    echo $! >"$LOGS/sqlserver.pid"
  fi
  wait_port 14330 "SQL Server stand-in"
fi

# --- SharePoint site stand-in (stubs/SharePointServer, port 18080) ---
if [ -d SharePointServer/bin/Debug/net10.0 ]; then
  if ! (exec 3<>/dev/tcp/127.0.0.1/18080) 2>/dev/null; then
    rm -rf "$LOGS/sharepoint"   # a fresh site from the seed (SharePointServer/site.xml)
    nohup dotnet SharePointServer/bin/Debug/net10.0/SharePointServer.dll 18080 "$LOGS/sharepoint" >"$LOGS/sharepoint.log" 2>&1 &
  fi
  wait_port 18080 "SharePoint site stand-in"
fi

# --- e-bill service stand-in (stubs/EBillServer, port 18090) ---
if [ -d EBillServer/bin/Debug/net10.0 ]; then
  if ! (exec 3<>/dev/tcp/127.0.0.1/18090) 2>/dev/null; then
    nohup dotnet EBillServer/bin/Debug/net10.0/EBillServer.dll 18090 "$LOGS/ebill" >"$LOGS/ebill.log" 2>&1 &
  fi
  wait_port 18090 "e-bill stand-in"
fi
