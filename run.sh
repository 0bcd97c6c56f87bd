#!/usr/bin/env bash
# Builds and runs the two programs, or their tests, on this machine with the stand-ins of stubs/
# (PostgreSQL behind the SQL Server stand-in, and the aiosmtpd mail host):
#   ./run.sh test     builds everything and runs the tests on fresh databases
#   ./run.sh freeze   runs FreezeUnfreeze (ConnectModule.main)
#   ./run.sh crn      runs the CRN freeze program (CO_ConnectModule.main)
set -euo pipefail
cd "$(dirname "$0")"
state=${FU_STATE:-/tmp/freezeunfreeze}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
export LANG=en_IN.UTF-8 MONO_IOMAP=all FU_MAILDIR=$state/maildir
export STANDIN_PG="Host=127.0.0.1;Port=55432;Username=postgres;Database=freezeunfreeze"
standin=stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll
mkdir -p "$state"

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
await() { for _ in $(seq 100); do listening "$1" && return 0; sleep 0.2; done; echo "nothing listens on $1" >&2; return 1; }
psql_() { psql -h 127.0.0.1 -p 55432 -U postgres -v ON_ERROR_STOP=1 -qtA "$@"; }

build() {
  for project in src/FreezeUnfreeze.vbproj src/CRNFreeze.vbproj stubs/SqlServerStandIn/SqlServerStandIn.vbproj "$@"; do
    dotnet build "$project" -nologo -v q "-clp:ErrorsOnly;NoSummary"
  done
}

start_standin() {
  listening 14330 && return 0
  nohup dotnet "$standin" >"$state/standin.log" 2>&1 &
  await 14330
}

stop_standin() {
  pkill -f "dotnet $standin" || true
  for _ in $(seq 50); do listening 14330 || return 0; sleep 0.1; done
}

hosts() {
  if ! listening 55432; then
    if [ ! -s "$state/pg/PG_VERSION" ]; then
      install -d -o postgres "$state/pg"
      LC_ALL=C.UTF-8 runuser -u postgres -- "$pgbin/initdb" -D "$state/pg" -A trust -U postgres >/dev/null
    fi
    LC_ALL=C.UTF-8 runuser -u postgres -- "$pgbin/pg_ctl" -D "$state/pg" -l "$state/pg/server.log" -w \
      -o "-p 55432 -k /tmp -c listen_addresses=127.0.0.1" start >/dev/null
  fi
  [ -n "$(psql_ -d postgres -c "select 1 from pg_database where datname='freezeunfreeze'")" ] ||
    psql_ -d postgres -c "create database freezeunfreeze"
  start_standin
  if [ ! -s "$state/mail.crt" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
      -keyout "$state/mail.key" -out "$state/mail.crt" 2>/dev/null
    # Trusted by the system, and by Mono through its copy of the system's store.
    cp "$state/mail.crt" /usr/local/share/ca-certificates/freezeunfreeze-mailhost.crt
    update-ca-certificates >/dev/null 2>&1
    cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
  fi
  if ! listening 2525; then
    nohup /usr/bin/python3 stubs/mailhost.py localhost 2525 "$FU_MAILDIR" "$state/mail.crt" "$state/mail.key" >"$state/mail.log" 2>&1 &
    await 2525
  fi
}

# The programs' own databases, made from the schema when they are not there yet.
databases() {
  for db in Brnmasters:Brnmasters CoMasters:Central; do
    [ -n "$(psql_ -d freezeunfreeze -c "select 1 from pg_tables where schemaname=lower('${db%%:*}') limit 1")" ] ||
      dotnet "$standin" load "${db%%:*}" "src/schema/${db##*:}.sql"
  done
}

case "${1:-}" in
  test)
    build tests/FreezeUnfreeze.Tests/FreezeUnfreeze.Tests.vbproj
    hosts
    # The tests make their databases themselves, in a database of their own.
    export STANDIN_PG="${STANDIN_PG/Database=freezeunfreeze/Database=freezeunfreeze_tests}"
    stop_standin
    psql_ -d postgres -c "drop database if exists freezeunfreeze_tests with (force)" -c "create database freezeunfreeze_tests"
    start_standin
    status=0
    packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
    xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
      tests/FreezeUnfreeze.Tests/bin/Debug/net48/FreezeUnfreeze.Tests.dll -parallel none 2>/dev/null | tee "$state/tests.log" || status=$?
    # Stop the stand-in of the test database, so that the programs' runs get their own again.
    stop_standin
    grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' "$state/tests.log" | tail -n 1 |
      awk -F'[:,] *' '{ print $2 - $4 - $6 " passed, " $4 + $6 " failed" }'
    exit $status ;;
  freeze|crn)
    build
    hosts
    databases
    exe=FreezeUnfreeze.exe
    [ "$1" = crn ] && exe=CRNFreeze.exe
    timeout 600 xvfb-run -a mono "src/bin/Debug/net48/$exe" ;;
  *)
    echo "usage: $0 test|freeze|crn" >&2
    exit 2 ;;
esac
