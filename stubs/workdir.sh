#!/bin/bash
# Makes the working folder that the program expects (it starts every outside program by a
# relative Windows name): the stand-ins of stubs/tools under those names, the font that
# drawtext names, dvd.xml, and the registry key whose processor name the program reads.
# Usage: workdir.sh PART DIR   (PART is 001 or 002)
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
tools="$root/stubs/tools"
part=$1
work=$2
mkdir -p "$work"
cd "$work"
link() { # link TOOL NAME: NAME as a real path and, as Mono needs for a start, with backslashes
    mkdir -p "$(dirname "$2")"
    ln -sfn "$tools/$1" "$2"
    [ "$(dirname "$2")" = . ] || ln -sfn "$tools/$1" "${2//\//\\}"
}
link ffmpeg FFMPEG/ffmpeg32.exe
link ffmpeg FFMPEG/ffmpeg64.exe
link ffprobe FFMPEG/ffprobe32.exe
link ffprobe FFMPEG/ffprobe64.exe
link ffmpeg ffmpeg.exe
link ffmpeg ffmpeg32.exe
link ffprobe ffprobe.exe
link mediainfo mediainfo/MediaInfo.exe
# videoinfo() hands MediaInfo its own folder before the file and skips the sections of the two
# files that the Windows folder holds, so the folder holds two here too.
ln -sfn "$tools/mediainfo" mediainfo/MediaInfo.dll
for t in dvdauthor/dvdauthor.exe cdburner/cdbxpcmd.exe HandBrake/HandBrake32.exe HandBrake/HandBrake64.exe \
         cdda2wav/cdda2wav.exe youtubedl/youtubedl.exe; do
    [ -e "$tools/$(basename "$(dirname "$t")")" ] && link "$(basename "$(dirname "$t")")" "$t"
done
ln -sfn /usr/share/fonts/truetype/dejavu/DejaVuSans.ttf arial.ttf
mkdir -p dvdauthor
cp "$root/${part}_FFMPEG/src/bin/Debug/net48/dvdauthor/dvd.xml" dvdauthor/ 2>/dev/null || true
key=registry/LocalMachine/hardware/description/system/centralprocessor/0
mkdir -p "$key"
echo '<values><value name="Identifier" type="string">Intel64 Family 6 Model 85 Stepping 7</value></values>' > "$key/values.xml"
