#!/usr/bin/env bash
# Installs the OBS Studio stand-in where Mono looks for C:\Program Files\obs-studio\bin\64bit\obs64.exe
# (and 32bit\obs32.exe). Mono enters the working directory C:\...\64bit\ as the relative path
# "C:/Program Files/obs-studio/bin/64bit\": given the folder nicolive2OBS.exe runs in, C: there
# links to / and the folder "64bit\" links to 64bit.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
for b in 64 32; do
  dir="/Program Files/obs-studio/bin/${b}bit"
  mkdir -p "$dir"
  cp "$here/obs$b.exe" "$dir/"
  ln -sfn "${b}bit" "$dir\\"
done
[ $# -eq 0 ] || ln -sfn / "$1/C:"
