#!/usr/bin/env bash
# Builds the repository and starts one program: ./start.sh sql | speech | editor
# Without a display it runs under Xvfb.
set -u
cd "$(dirname "$0")"
case "${1:-}" in
    sql) exe=001_SQLParsing/src/bin/Debug/net48/SQLParsing.exe ;;
    speech) exe=002_PartsOfSpeech/src/bin/Debug/net48/PartsOfSpeech.exe ;;
    editor) exe=003_InfragisticsSyntaxParsingSamples/src/bin/Debug/net48/SyntaxParsingSamples.exe ;;
    *) echo "usage: $0 sql|speech|editor" >&2; exit 2 ;;
esac
dotnet build SyntaxParsingSamples.slnx -nologo -clp:ErrorsOnly || exit 1
cd "$(dirname "$exe")"
if [ -n "${DISPLAY:-}" ]; then
    exec mono "$(basename "$exe")"
fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$(basename "$exe")"
