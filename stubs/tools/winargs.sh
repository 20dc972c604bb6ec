# Sourced by the stand-ins below: the program builds Windows paths ("/x/in\temp\clip.mp4.wav")
# and Mono hands them to a child as they are. Each argument's backslashes become slashes, but
# for ffmpeg's "\:" escapes, which stay. The result is in the array args.
args=()
for a in "$@"; do
    a="${a//\\:/$'\x01'}"
    a="${a//\\//}"
    args+=("${a//$'\x01'/\\:}")
done
