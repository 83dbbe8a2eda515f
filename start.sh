#!/usr/bin/env bash
# Starts VATGenerator as the POS product would, on this machine's stand-ins:
#   ./start.sh [product server database password companyid [HQ] [CONSOLIDATED]]
# Without arguments it starts the seed's RPOS6 company 1. NO_EXCEL=1 leaves Excel unregistered,
# so the program exports through the Calc stand-in.
set -euo pipefail
cd "$(dirname "$0")"
bash stubs/install.sh
dotnet build src/VATGenerator.vbproj -c Release -nologo -v q -clp:ErrorsOnly
args=("$@")
[ ${#args[@]} -gt 0 ] || args=(RPOS6 127.0.0.1,14330 rpos6db secret 1)
bash stubs/SqlServer/start.sh
case " ${args[*]^^} " in *" HQ "*) bash stubs/HQ/start.sh ;; esac
out=src/bin/Release/net48
printf 'Server=%s\nPassword=%s\n' "${args[1]}" "${args[3]}" > $out/AP_Pur_imp.ini
reg="${MONO_REGISTRY_PATH:-/etc/mono/registry}/ClassesRoot/excel.application"
if [ -n "${NO_EXCEL:-}" ]; then rm -rf "$reg"; else mkdir -p "$reg"; fi
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
if [ -n "${DISPLAY:-}" ]; then exec mono $out/VATGenerator.exe "${args[@]}"; fi
exec xvfb-run -a mono $out/VATGenerator.exe "${args[@]}"
