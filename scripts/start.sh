#!/usr/bin/env bash
# Starts the program: builds everything, starts PostgreSQL with the database script loaded, the SQL Server
# stand-in and the example host (host/, nginx + fastcgi-mono-server4 on 127.0.0.1:8080), and prints the
# address to open. Stop the host with: bash scripts/web.sh stop host (the stand-in: bash scripts/db.sh stop)
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build VelsaLia.slnx -nologo -v q || exit 1
bash scripts/db.sh start || exit 1
bash scripts/web.sh start host host 8080 || exit 1
echo "Open http://127.0.0.1:8080/Default.aspx?tabid=1&mid=1&ctl=Dispatcher (the module's settings; its form: Default.aspx?tabid=1&mid=1)"
echo "Sign in as admin / admin (administrator) or user / user (plain user); mail drops into host/App_Data/Mail"
