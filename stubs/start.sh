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

# --- SharePoint site stand-in (stubs/SharePointServer, port 18080) ---

# --- e-bill service stand-in (stubs/EBillServer, port 18090) ---
