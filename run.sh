#!/usr/bin/env bash
# Import VAT: instalacja, baza danych, budowa, testy i start programu.
#   bash run.sh test    - instaluje brakujące pakiety, zakłada bazę, buduje i uruchamia testy
#   bash run.sh start   - jw. bez testów, potem uruchamia program (okno "Import VAT")
set -euo pipefail
cd "$(dirname "$0")"
export LANG=pl_PL.UTF-8 MONO_IOMAP=all
export CDN_POLACZENIE="Host=localhost;Port=5432;Database=jk_importvat3;Username=jk;Password=jk"

# --- pakiety (Mono z Windows Forms, Xvfb, PostgreSQL) ---
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_ctlcluster >/dev/null \
   || [ ! -e /usr/lib/mono/4.5/System.Windows.Forms.dll ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-windows-forms4.0-cil xvfb xauth postgresql
fi

# --- PostgreSQL: serwer, rola, baza, schematy (stand-in hosta + tabela programu) ---
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$ver main" || pg_createcluster "$ver" main
pg_ctlcluster "$ver" main start 2>/dev/null || true
until pg_isready -q -h localhost; do sleep 1; done
su postgres -c "psql -qtAc \"select 1 from pg_roles where rolname='jk'\"" | grep -q 1 \
  || su postgres -c "psql -qc \"create role jk login password 'jk'\""
su postgres -c "psql -qtAc \"select 1 from pg_database where datname='jk_importvat3'\"" | grep -q 1 \
  || su postgres -c "createdb -O jk jk_importvat3"
export PGPASSWORD=jk
# testy zawsze od czystej bazy; start zostawia dane z poprzednich importów
if [ "${1:-test}" = test ] || ! psql -qtA -h localhost -U jk jk_importvat3 -c "select 1 from pg_namespace where nspname='cdn'" | grep -q 1; then
  psql -q -h localhost -U jk jk_importvat3 -c "drop schema if exists cdn cascade; drop table if exists JK_ImportVAT3_KNF"
  psql -q -v ON_ERROR_STOP=1 -h localhost -U jk jk_importvat3 -f stubs/optima.sql -f src/JK_ImportVAT3_KNF.sql
fi

# --- budowa ---
dotnet build -nologo -v q src/JKImportVAT3.vbproj

# Przykładowe ustawienia, gdy rejestr programu (Mono: ~/.mono/registry) jeszcze ich nie ma
ustawienia() {
  local reg="$HOME/.mono/registry/CurrentUser/software/jk/jk_importvat3"
  [ -f "$reg/values.xml" ] || { mkdir -p "$reg"; cp src/Ustawienia/values.xml "$reg/"; }
}

case "${1:-test}" in
  test)
    dotnet build -nologo -v q tests/JKImportVAT3.Tests.vbproj
    runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe)
    export HOME=$(mktemp -d)     # testy nie ruszają ustawień użytkownika (rejestr Mono: ~/.mono/registry)
    ustawienia
    wyniki=$(mktemp)
    xvfb-run -a mono "$runner" tests/bin/Debug/net48/JKImportVAT3.Tests.dll -noshadow -parallel none | tee "$wyniki"
    read -r t e f <<< "$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' "$wyniki" | tail -1 | tr -dc '0-9 ')"
    echo "$((t - e - f)) passed, $((e + f)) failed"
    ;;
  start)
    ustawienia
    exe=src/bin/Debug/net48/JKImportVAT3.exe
    if [ -n "${DISPLAY:-}" ]; then mono "$exe"; else xvfb-run -a mono "$exe"; fi
    ;;
esac
