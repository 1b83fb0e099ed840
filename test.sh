#!/usr/bin/env bash
# Builds every project of BKOffice.slnx and runs the tests under Mono, which it installs from
# Debian's packages (mono-complete) when missing.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null; then
    sudo=$([ "$(id -u)" = 0 ] || echo sudo)
    $sudo apt-get update
    $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete
fi
dotnet build BKOffice.slnx
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
MONO_IOMAP=all mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll
