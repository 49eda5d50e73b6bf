#!/usr/bin/env bash
# Starts (or stops) what the program and its tests need, all on 127.0.0.1:
# the database and the SQL Server stand-in (scripts/db.sh), the example sites (scripts/web.sh): the module's
# example host (host/, built by host/Host.csproj) on 8080 and the VB example page on 8081.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
action=${1:-start}
[ -f scripts/db.sh ] && { bash scripts/db.sh "$action" || exit 1; }
if [ -f scripts/web.sh ]; then
  bash scripts/web.sh "$action" host host 8080 || exit 1
  bash scripts/web.sh "$action" ralleria 003_RalleRia/example 8081 || exit 1
fi
exit 0
