#!/usr/bin/env bash
# Runs a sample script in the console stand-in: stubs/samples/start.sh <script.scr> [drawing].
# @ROOT@ in the script becomes the checkout's folder: Mono maps the plug-ins' backslash paths
# (MONO_IOMAP=all) in absolute paths only. Windows (progress, dialogs) need a display: xvfb-run.
set -e
root=$(cd "$(dirname "$0")/../.." && pwd)
script=$(mktemp --suffix=.scr)
trap 'rm -f "$script"' EXIT
sed "s|@ROOT@|$root|g" "$1" > "$script"
MONO_IOMAP=all mono "$root/stubs/AcCoreConsole/bin/Debug/net48/accoreconsole.exe" ${2:+/i "$2"} /s "$script"
