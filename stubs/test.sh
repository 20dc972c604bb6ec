#!/bin/bash
# Builds the parts, the stubs and the tests, then runs the tests of both parts under Xvfb, with
# the French culture and the path mapping that the program needs (see README). The parts run one
# after the other (-m:1): the program's workers touch its windows from their own threads, which
# Mono's Windows Forms survives less often on a machine that the other part's encodes keep busy.
set -e
cd "$(dirname "$0")/.."
export LANG=fr_FR.UTF-8 MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
dotnet build FFMPEG.sln
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test FFMPEG.sln --no-build -m:1 "$@"
