#!/usr/bin/env bash
# Builds every project of the repository and runs all tests with Mono (under Xvfb without a display).
set -u
cd "$(dirname "$0")"
# Without a display, the whole script runs again under one Xvfb server.
if [ -z "${DISPLAY:-}" ]; then
    exec xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" "$0" "$@"
fi
dotnet build SyntaxParsingSamples.slnx -nologo -clp:ErrorsOnly || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
: > /tmp/xunit-summary.txt
# One process for each part: Windows Forms under Mono does not survive a second AppDomain.
for tests in 001_SQLParsing/tests/bin/Debug/net48/SQLParsing.Tests.dll \
             002_PartsOfSpeech/tests/bin/Debug/net48/PartsOfSpeech.Tests.dll \
             003_InfragisticsSyntaxParsingSamples/tests/bin/Debug/net48/SyntaxParsingSamples.Tests.dll; do
    mono "$runner" "$tests" -noshadow -noappdomain | tee -a /tmp/xunit-summary.txt
    [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
done
# The plain closing line: N passed, N failed.
awk '/Total: [0-9]+/ { for (i = 1; i < NF; i++) { v = $(i+1); gsub(",", "", v); if ($i == "Total:") t += v; if ($i == "Failed:" || $i == "Errors:") f += v } }
     END { printf "%d passed, %d failed\n", t - f, f }' /tmp/xunit-summary.txt
exit $status
