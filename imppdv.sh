#!/usr/bin/env bash
# ImpPdv on Mono: installs what is missing (Debian packages, NuGet), builds, then
#   bash imppdv.sh start   starts PostgreSQL with the schema, the SQL Server stand-in and ImpPdv
#   bash imppdv.sh test    starts the same services on a fresh database and runs the tests
set -euo pipefail
cd "$(dirname "$0")"
raiz=$PWD
bin=$raiz/src/bin/Debug/net48
cfg() { grep -A1 "name=\"$1\"" src/app.config | sed -n 's:.*<value>\(.*\)</value>.*:\1:p'; }

instalar() {
  local falta=""
  for p in mono-complete xvfb xauth libgdiplus postgresql; do dpkg -s "$p" >/dev/null 2>&1 || falta="$falta $p"; done
  if [ -n "$falta" ]; then apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -yq $falta; fi
  dotnet build -nologo -v q src/ImpPdv.vbproj
  dotnet build -nologo -v q stubs/SqlServer/SqlServer.vbproj
}

# PostgreSQL with database BDPdv owned by the login sa/PswSql of the settings; "nueva" drops it first.
base_de_datos() {
  local ver cl bd=$(cfg BDPdv) psw=$(cfg PswSql)
  read -r ver cl _ < <(pg_lsclusters -h | head -1)
  pg_ctlcluster "$ver" "$cl" start 2>/dev/null || true
  su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname = 'sa'\"" | grep -q 1 ||
    su postgres -c "psql -qc \"CREATE ROLE sa LOGIN PASSWORD '$psw'\""
  [ "${1:-}" = nueva ] && su postgres -c "psql -qc 'DROP DATABASE IF EXISTS $bd'"
  if ! su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname = '$bd'\"" | grep -q 1; then
    su postgres -c "psql -qc 'CREATE DATABASE $bd OWNER sa'"
    PGPASSWORD=$psw psql -q -h 127.0.0.1 -U sa -d "$bd" -v ON_ERROR_STOP=1 -f src/pdv.sql
  fi
}

servidor_sql() {
  dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$bin/ImpPdv.exe.config" &
  trap "kill $! 2>/dev/null" EXIT
  for _ in $(seq 50); do (echo >/dev/tcp/127.0.0.1/"$(cfg PtoSql)") 2>/dev/null && return; sleep 0.2; done
  echo "SQL Server stand-in did not start" >&2; exit 1
}

en_pantalla() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1024x768x24" "$@"; fi; }

# The program's Windows folders, on the "drive" Mid(CurDir(), 1, 2) of its working folder. MONO_IOMAP
# maps their backslashes, but not for images saved through libgdiplus: links under the unmapped
# names lead those to the same files.
carpetas() {
  local d=${raiz:0:2}
  mkdir -p "$d/SybeDex/Pdv" "$d/SierraDocs/Pdv"
  for f in CodBar.jpg CodBarW.jpg; do ln -sfn "$d/SybeDex/Pdv/$f" "$d\\SybeDex\\Pdv\\$f"; done
}

export MONO_IOMAP=all
case "${1:-}" in
  start)
    instalar; base_de_datos; servidor_sql
    carpetas; cd "$bin" && en_pantalla mono ImpPdv.exe ;;
  test)
    instalar; dotnet build -nologo -v q tests/ImpPdv.Tests.vbproj
    base_de_datos nueva; servidor_sql; carpetas
    en_pantalla mono "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/ImpPdv.Tests.dll ;;
  *) echo "usage: bash imppdv.sh start|test" >&2; exit 2 ;;
esac
