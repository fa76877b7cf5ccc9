#!/usr/bin/env bash
# Installs what is needed (Debian packages, NuGet packages), starts PostgreSQL with the fax
# service's database, builds every part and runs all tests under Mono on Xvfb.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v mono >/dev/null || ! command -v gs >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_lsclusters >/dev/null; then
	apt-get update -q
	DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete ghostscript xvfb postgresql
fi

read -r pg_version pg_cluster pg_port _ _ pg_data _ < <(pg_lsclusters -h | head -n 1)
if ! pg_isready -q -p "$pg_port"; then
	# Lock files left by a server that no longer runs keep a new one from starting.
	rm -f "$pg_data/postmaster.pid" "/var/run/postgresql/.s.PGSQL.$pg_port.lock"
	pg_ctlcluster "$pg_version" "$pg_cluster" start
fi
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname = 'lorvidor'\"" | grep -q 1 ||
	su postgres -c "psql -qc \"CREATE ROLE lorvidor LOGIN PASSWORD 'lorvidor'\""
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname = 'lorvidor'\"" | grep -q 1 ||
	su postgres -c "createdb -O lorvidor lorvidor"
PGPASSWORD=lorvidor psql -h 127.0.0.1 -U lorvidor -q -f 004_LorvidorNETServicesFaxApp/src/Lorvidor.NET.Services.sql lorvidor

dotnet build Lorvidor.slnx
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
	tests/Interop.Tests/bin/Debug/net48/Interop.Tests.dll \
	004_LorvidorNETServicesFaxApp/tests/bin/Debug/net48/LorvidorNETServicesFaxApp.Tests.dll \
	-noshadow
