#!/usr/bin/env bash
# Sets this machine up for the bill print (Debian's Mono and PostgreSQL, the shop database with
# the sample bill), then runs the tests or prints the sample bill with the example:
#   bash run.sh test
#   bash run.sh Bill | BillCopy | TestPrint
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

if ! command -v mono >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete postgresql >/dev/null
fi
read -r version cluster _ status _ < <(pg_lsclusters -h | head -n 1)
[ "$status" = online ] || pg_ctlcluster "$version" "$cluster" start

runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
DROP DATABASE IF EXISTS shopaid;
DO $$ BEGIN CREATE ROLE shopaid LOGIN PASSWORD 'shopaid'; EXCEPTION WHEN duplicate_object THEN NULL; END $$;
CREATE DATABASE shopaid OWNER shopaid;
SQL
data=(src/schema.sql example/sample.sql)
[ "${1:-}" = test ] && data+=(tests/testdata.sql)
for file in "${data[@]}"; do
    PGPASSWORD=shopaid psql -q -v ON_ERROR_STOP=1 -h localhost -U shopaid -d shopaid -f "$file"
done

case "${1:-}" in
    test) dotnet test tests ;;
    Bill | BillCopy) type=$1 ;;
    TestPrint) type="TestPrint|7" ;;
    *) echo "usage: bash run.sh test | Bill | BillCopy | TestPrint" >&2; exit 2 ;;
esac
if [ -n "${type:-}" ]; then
    dotnet build example -v q -nologo >/dev/null
    mono example/bin/PrintBill.exe 101 2026-12-01 A 1001 "$type" out
fi
