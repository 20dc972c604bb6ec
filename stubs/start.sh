#!/bin/bash
# Starts part 001 or 002 of the program under Mono, in its working folder.
# Usage: stubs/start.sh 002    (FFMPEG_WORK chooses the working folder, default ~/ffmpeg-work/PART)
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
part=${1:-002}
work=${FFMPEG_WORK:-$HOME/ffmpeg-work/$part}
exe="$root/${part}_FFMPEG/src/bin/Debug/net48/FFMPEG.exe"
[ -f "$exe" ] || dotnet build "$root/${part}_FFMPEG/src/FFMPEG.vbproj" -v q
"$root/stubs/workdir.sh" "$part" "$work"
cd "$work"
export LANG=fr_FR.UTF-8 MONO_IOMAP=all MONO_REGISTRY_PATH="$work/registry"
exec mono "$exe"
