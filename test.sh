#!/usr/bin/env bash
# Installs what a clean Debian machine lacks, builds VATGenerator, its stand-ins and the tests,
# starts the stand-ins and runs the tests under Mono and Xvfb. Prints "N passed, N failed" last.
set -euo pipefail
cd "$(dirname "$0")"
bash stubs/install.sh
dotnet build tests/VATGenerator.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly
# A fresh copy of the seed for every run; the tests change the data.
export VATGEN_SQL_DIR=$(mktemp -d /tmp/vatgen-test-sql.XXXXXX)
trap 'bash stubs/HQ/stop.sh; bash stubs/SqlServer/stop.sh; rm -rf "$VATGEN_SQL_DIR"' EXIT
bash stubs/SqlServer/start.sh
bash stubs/HQ/start.sh
out=tests/bin/Release/net48
printf 'Server=127.0.0.1,14330\nPassword=secret\n' > $out/AP_Pur_imp.ini
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH" MONO_REGISTRY_PATH="$PWD/tests/bin/registry"
mkdir -p "$MONO_REGISTRY_PATH/ClassesRoot/excel.application"
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
set +e
xvfb-run -a mono "$runner" $out/VATGenerator.Tests.dll -parallel none -noshadow 2>&1 | tee /tmp/vatgen-tests.log
set -e
total=$(grep -oP 'Total: \K[0-9]+' /tmp/vatgen-tests.log | tail -1)
failed=$(grep -oP 'Failed: \K[0-9]+' /tmp/vatgen-tests.log | tail -1)
errors=$(grep -oP 'Errors: \K[0-9]+' /tmp/vatgen-tests.log | tail -1)
skipped=$(grep -oP 'Skipped: \K[0-9]+' /tmp/vatgen-tests.log | tail -1)
total=${total:-0}; failed=$(( ${failed:-1} + ${errors:-0} ))
echo "$(( total - failed - ${skipped:-0} )) passed, $failed failed"
[ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
