#!/bin/bash
# Stand-in for the Windows drive C: on Linux. Usage: drive.sh FOLDER VERSION...
# Lays out in FOLDER the CalteTraRDC folder as Mono on Linux resolves the launcher's paths, holding
# the stand-in program (remotescan.sh) as FENVAVELRemoteScan-VERSION.exe, one per VERSION, with
# last-write times rising in the order the versions are given.
set -e
win='C:\Program Files (x86)\CalteTraRDC\'
real="$1/C:/Program Files (x86)/CalteTraRDC"
mkdir -p "$real"
ln -sfn "$real" "$1/$win"
ln -sfn CalteTraRDC "$real\\"
minute=0
for version in "${@:2}"; do
  name="FENVAVELRemoteScan-$version.exe"
  cp "$(dirname "$0")/remotescan.sh" "$real/$name"
  chmod +x "$real/$name"
  touch -d "@$((1600000000 + 60 * ++minute))" "$real/$name"
  ln -sfn "$real/$name" "$1/$win$name"
done
