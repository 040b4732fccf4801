#!/bin/sh
# Stand-in for the text-to-speech script that HSTouch Server runs (./speak_to_file.sh FILE TEXT): no speech
# engine is rebuilt; it uses espeak-ng where installed, else it writes a silent 8 kHz WAV file.
mkdir -p "$(dirname "$1")"
if command -v espeak-ng >/dev/null 2>&1; then exec espeak-ng -w "$1" "$2"; fi
printf 'RIFF\044\000\000\000WAVEfmt \020\000\000\000\001\000\001\000\100\037\000\000\100\037\000\000\001\000\010\000data\000\000\000\000' > "$1"
echo "speak_to_file: $1 <- $2"
