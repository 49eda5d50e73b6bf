#!/usr/bin/env bash
# Builds the Visual Basic library's example page (003_RalleRia/example), serves it on 127.0.0.1:8081
# with scripts/web.sh and prints the address to open. Stop it with: bash scripts/web.sh stop ralleria
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build 003_RalleRia/example/RalleRia.Example.vbproj -nologo -v q || exit 1
bash scripts/web.sh start ralleria 003_RalleRia/example 8081 || exit 1
echo "Open http://127.0.0.1:8081/Default.aspx"
