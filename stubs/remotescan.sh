#!/bin/sh
# Stand-in for the FENVAVELRemoteScan program, an outside program that cannot be had here.
# It records which file was started, with which arguments (each one quoted) and in which folder
# (printed, and appended to started.log in its own folder), and ends.
self=$(readlink -f "$0")
line="started $(basename "$self") with$(printf " '%s'" "$@") in $(pwd -P)"
echo "$line"
echo "$line" >> "$(dirname "$self")/started.log"
