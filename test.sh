#!/usr/bin/env bash
# Builds the library, the SQL Server stand-in, the tests and the example, then runs the tests
# under Mono. Installs Mono, libgdiplus and PostgreSQL when missing and starts PostgreSQL and the
# stand-in (stubs/SqlServer) when they are not running.
set -eu
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v pg_ctlcluster >/dev/null || ! ldconfig -p | grep -q libgdiplus; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete libgdiplus postgresql >/dev/null
fi
if ! pg_lsclusters -h | grep -q online; then
  pg_ctlcluster "$(pg_lsclusters -h | awk 'NR==1{print $1}')" main start
fi
su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\""
paquetes=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
export LANG=es_PY.UTF-8 MONO_IOMAP=all
for p in stubs/SqlServer/SqlServer.vbproj tests/TaldaRia.Tests.vbproj example/Ejemplo.vbproj; do
  dotnet build -v q -nologo -clp:ErrorsOnly "$p"
done
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 >/tmp/sqlserver-standin.log 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
set +e
mono "$paquetes"xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/TaldaRia.Tests.dll "$@" | tee /tmp/taldaria-tests.log
estado=${PIPESTATUS[0]}
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' /tmp/taldaria-tests.log |
  awk -F'[:,] *' '{print $2 - $4 - $6 - $8 " passed, " $6 + $4 " failed, " $8 " skipped"}'
exit $estado
