#!/usr/bin/env bash
# Builds every part and runs all tests under Mono on a virtual X display, with MONO_IOMAP=all (the
# code's backslash paths) and HOME and TMPDIR in a scratch folder (Mono's My Documents is $HOME).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build RevitSuite.slnx -nologo -v q -clp:ErrorsOnly
xunit="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
scratch="$(mktemp -d)"
mkdir -p "$scratch/home" "$scratch/tmp"
export MONO_IOMAP=all HOME="$scratch/home" TMPDIR="$scratch/tmp"
status=0
for tests in tests/*/bin/Debug/*Tests.dll; do
    (cd "$(dirname "$tests")" && xvfb-run -a mono "$xunit" "$(basename "$tests")" -noshadow) || status=1
done
rm -rf "$scratch"
exit $status
