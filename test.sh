#!/usr/bin/env bash
# Builds the library, stand-ins, host example and tests, then runs the tests under Mono.
# Installs Mono (with Mono.Data.Sqlite) from Debian's packages when it is missing.
# Last line: "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || [ ! -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete libmono-sqlite4.0-cil >/dev/null
fi
dotnet build FennozaAWFinMain.slnx -nologo -v q
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -n 1)
set +e
MONO_IOMAP=all mono "$runner" tests/bin/FennozaAWFinMain.Tests.dll -noshadow | tee /tmp/finmain-tests.log
code=${PIPESTATUS[0]}
set -e
summary=$(grep -E "Total: [0-9]+" /tmp/finmain-tests.log | tail -n 1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
[ "$code" -eq 0 ] && [ "$total" -gt 0 ]
