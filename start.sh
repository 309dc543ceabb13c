#!/usr/bin/env bash
# Builds the program and the printer stand-in, makes sure MariaDB runs with firma0 loaded, prepares
# the mode given (df_txt or paragony) in the program's output folder and starts the program there.
# The stand-in prints every frame the program sends; it is ended when the program closes.
set -e
tryb=${1:-df_txt}
cd "$(dirname "$0")"
dotnet build src -v q -nologo
dotnet build stubs/drukarka -v q -nologo
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "use firma0" 2>/dev/null || mysql < db/firma0.sql
cd src/bin/Debug/net48
case $tryb in
  df_txt) rm -f multi_sd.dll; mkdir -p df_txt ;;
  paragony) rm -rf df_txt; touch multi_sd.dll ;;
  *) echo "usage: $0 df_txt|paragony" >&2; exit 2 ;;
esac
mono ../../../../stubs/drukarka/bin/Debug/net48/drukarka.exe &
drukarka=$!
trap 'kill $drukarka' EXIT
MONO_IOMAP=all LANG=pl_PL.UTF-8 mono WindowsApplication1.exe
