#!/bin/sh
# Stand-in for the script that HSTouch Server runs to play a sound file on this machine (./play_audio.sh FILE):
# it plays with aplay where installed, else it only reports the file.
if command -v aplay >/dev/null 2>&1; then exec aplay -q "$1"; fi
echo "play_audio: $1"
