#!/usr/bin/env bash
# Installs what is missing (Debian packages, NuGet restore), builds everything, starts the
# stand-ins and runs every test under Mono and Xvfb. Exits non-zero on a failure. Run as root.
set -euo pipefail
cd "$(dirname "$0")"
missing=""
for package in mono-complete ca-certificates-mono xvfb xauth python3-pyftpdlib openssl; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $missing >/dev/null
fi
dotnet build BackEnd.slnx -nologo -v q
bash stubs/start
runner=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
# Extra arguments go to the xunit console runner (for example -method NAME).
output=$(mktemp)
status=0
MONO_IOMAP=all timeout 1800 xvfb-run -a mono "$runner" tests/bin/Debug/net48/BackEnd.Tests.dll "$@" | tee "$output" || status=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' "$output" |
  awk '{ print $1 - $2 - $3 " passed, " $2 + $3 " failed" }'
exit $status
