#!/bin/bash
# Starts the SQL Server stand-in and runs the example under Mono on the sample workbook, or on the
# workbook and sheet named: bash example/run.sh [workbook.xlsx] [sheet]
set -e
[ $# -gt 0 ] && set -- "$(realpath "$1")" "${@:2}"
cd "$(dirname "$0")"
command -v mono >/dev/null || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete >/dev/null; }
bash ../stubs/SqlServer/start.sh
dotnet build -v q --nologo Ejemplo.vbproj >/tmp/ejemplo.build.log || { cat /tmp/ejemplo.build.log; exit 1; }
MONO_IOMAP=all mono bin/Debug/net48/Ejemplo.exe "$@"
